' Stand-in for the ComponentOne C1TrueDBGrid library: a DataGridView in virtual mode over a
' DataView, with the C1-shaped columns, splits, value items and events this program calls.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace C1.Win.C1TrueDBGrid

    Public Enum CellTipEnum
        NoCellTips
        Anchored
        Floating
    End Enum

    Public Enum PresentationEnum
        Normal
        ComboBox
        SortedComboBox
        CheckBox
    End Enum

    Public Enum MarqueeEnum
        DottedCellBorder
        SolidCellBorder
        HighlightCell
        HighlightRow
        HighlightRowRaiseCell
        NoMarquee
        FloatingEditor
    End Enum

    Public Enum DataViewEnum
        Normal
        GroupBy
    End Enum

    Public Enum AggregateEnum
        None
        Sum
    End Enum

    Public Enum GroupPositionEnum
        None
        HeaderAndFooter
    End Enum

    Public Enum AlignHorzEnum
        General
        Near
        Center
        Far
    End Enum

    Public Delegate Sub ColEventHandler(sender As Object, e As ColEventArgs)
    Public Delegate Sub BeforeColUpdateEventHandler(sender As Object, e As BeforeColUpdateEventArgs)
    Public Delegate Sub FetchCellTipsEventHandler(sender As Object, e As FetchCellTipsEventArgs)
    Public Delegate Sub FetchCellStyleEventHandler(sender As Object, e As FetchCellStyleEventArgs)

    Public Class ColEventArgs
        Inherits EventArgs
        Public ReadOnly Property Column As C1DisplayColumn
        Public Sub New(Column As C1DisplayColumn)
            Me.Column = Column
        End Sub
    End Class

    Public Class BeforeColUpdateEventArgs
        Inherits ColEventArgs
        Public ReadOnly Property OldValue As Object
        Public Property Cancel As Boolean
        Public Sub New(Column As C1DisplayColumn, OldValue As Object)
            MyBase.New(Column)
            Me.OldValue = OldValue
        End Sub
    End Class

    Public Class FetchCellTipsEventArgs
        Inherits EventArgs
        Public Property Column As C1DisplayColumn
        Public Property Row As Integer
        Public Property CellTip As String = String.Empty
    End Class

    Public Class FetchCellStyleEventArgs
        Inherits EventArgs
        Public Property Row As Integer
        Public Property Col As Integer
        Public Property CellStyle As New Style
    End Class

    ''' <summary>Text colour, alignment and image of a cell; an empty colour keeps the grid's own.</summary>
    Public Class Style
        Public Property ForeColor As Color
        Public Property ForegroundImage As Image
        Public Property HorizontalAlignment As AlignHorzEnum
    End Class

    Public Class ValueItem
        ''' <summary>The cell text this item stands for ("True", "False", "Null" or a description).</summary>
        Public Property Value As Object
        ''' <summary>What the cell shows for that value: an Image or a text.</summary>
        Public Property DisplayValue As Object
    End Class

    Public Class ValueItems
        Public ReadOnly Property Values As New Collection(Of ValueItem)
        Public Property Translate As Boolean
        Public Property Presentation As PresentationEnum
        ''' <summary>Items offered while editing a combo cell; 0 offers none.</summary>
        Public Property MaxComboItems As Integer = 5

        ''' <summary>The item whose Value matches the raw cell value (DBNull matches "Null").</summary>
        Friend Function Cerca(Valore As Object) As ValueItem
            Dim Testo As String = If(Valore Is Nothing OrElse Valore Is DBNull.Value, "Null", Convert.ToString(Valore))
            Return Values.FirstOrDefault(Function(v) String.Equals(Convert.ToString(v.Value), Testo, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class GroupInfo
        Public Property Position As GroupPositionEnum
        Public Property HeaderText As String = String.Empty
        Public Property FooterText As String = String.Empty
    End Class

    ''' <summary>A bound column; Value and Text read and write the grid's current row.</summary>
    Public Class C1DataColumn
        Friend Grid As C1TrueDBGrid
        Private _DataField As String = String.Empty, _Caption As String = String.Empty, _NumberFormat As String = String.Empty
        Private _DataWidth As Integer
        Private ValoreLibero As Object = DBNull.Value
        Public ReadOnly Property ValueItems As New ValueItems
        Public ReadOnly Property GroupInfo As New GroupInfo
        Public Property Aggregate As AggregateEnum

        Public Property DataField As String
            Get
                Return _DataField
            End Get
            Set(v As String)
                _DataField = If(v, String.Empty)
                Grid?.Disponi()
            End Set
        End Property

        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(v As String)
                _Caption = If(v, String.Empty)
                Grid?.Disponi()
            End Set
        End Property

        ''' <summary>A .NET format or one of the named ones ("Short Date", "General Number", ...).</summary>
        Public Property NumberFormat As String
            Get
                Return _NumberFormat
            End Get
            Set(v As String)
                _NumberFormat = If(v, String.Empty)
                Grid?.Invalidate()
            End Set
        End Property

        ''' <summary>Most characters that can be typed in a cell (0: no limit).</summary>
        Public Property DataWidth As Integer
            Get
                Return _DataWidth
            End Get
            Set(v As Integer)
                _DataWidth = v
                Grid?.Disponi()
            End Set
        End Property

        Public Property Value As Object
            Get
                If Grid Is Nothing OrElse DataField.Length = 0 Then Return ValoreLibero
                Return Grid.Valore(Grid.Row, Me)
            End Get
            Set(v As Object)
                If Grid Is Nothing OrElse DataField.Length = 0 Then
                    ValoreLibero = v
                Else
                    Grid.Scrivi(Grid.Row, Me, v)
                End If
            End Set
        End Property

        Public Property Text As String
            Get
                If Grid Is Nothing Then Return Convert.ToString(ValoreLibero)
                Return Grid.Testo(Me, Value)
            End Get
            Set(v As String)
                Value = If(Grid Is Nothing, v, Grid.Converti(Me, v))
            End Set
        End Property

        ''' <summary>The type of the bound table column, or Nothing when unbound.</summary>
        Friend Function Tipo() As Type
            Dim t As DataTable = Grid?.Vista?.Table
            If t Is Nothing OrElse Not t.Columns.Contains(DataField) Then Return Nothing
            Return t.Columns(DataField).DataType
        End Function
    End Class

    ''' <summary>How one split shows one column.</summary>
    Public Class C1DisplayColumn
        Private ReadOnly Grid As C1TrueDBGrid
        Private _Visible As Boolean = True, _Locked, _Button As Boolean, _Width As Integer = 100
        Public ReadOnly Property DataColumn As C1DataColumn
        Public Property Style As New Style
        Public Property ButtonAlways As Boolean
        Public Property AutoDropDown As Boolean
        ''' <summary>Raises FetchCellStyle for each cell of this column.</summary>
        Public Property FetchStyle As Boolean

        Friend Sub New(Grid As C1TrueDBGrid, DataColumn As C1DataColumn)
            Me.Grid = Grid
            Me.DataColumn = DataColumn
        End Sub

        Public Property Visible As Boolean
            Get
                Return _Visible
            End Get
            Set(v As Boolean)
                _Visible = v
                Grid.Disponi()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return _Width
            End Get
            Set(v As Integer)
                _Width = v
                Grid.Disponi()
            End Set
        End Property

        Public Property Locked As Boolean
            Get
                Return _Locked
            End Get
            Set(v As Boolean)
                _Locked = v
                Grid.Disponi()
            End Set
        End Property

        ''' <summary>A button in the current cell that raises ButtonClick.</summary>
        Public Property Button As Boolean
            Get
                Return _Button
            End Get
            Set(v As Boolean)
                _Button = v
                Grid.Disponi()
            End Set
        End Property
    End Class

    Public Class C1DisplayColumnCollection
        Private ReadOnly Elenco As New List(Of C1DisplayColumn)
        Friend Sub New(Elenco As IEnumerable(Of C1DisplayColumn))
            Me.Elenco.AddRange(Elenco)
        End Sub
        Friend ReadOnly Property Lista As List(Of C1DisplayColumn)
            Get
                Return Elenco
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As C1DisplayColumn
            Get
                Return Elenco(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(col As C1DataColumn) As C1DisplayColumn
            Get
                Return Elenco.First(Function(d) d.DataColumn Is col)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Elenco.Count
            End Get
        End Property
    End Class

    ''' <summary>A group of columns; each split has a display column for every column.</summary>
    Public Class Split
        Public ReadOnly Property DisplayColumns As C1DisplayColumnCollection
        Friend Sub New(Colonne As IEnumerable(Of C1DisplayColumn))
            DisplayColumns = New C1DisplayColumnCollection(Colonne)
        End Sub
    End Class

    Public Class C1DataColumnCollection
        Inherits Collection(Of C1DataColumn)
        Private ReadOnly Grid As C1TrueDBGrid
        Friend Sub New(Grid As C1TrueDBGrid)
            Me.Grid = Grid
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As C1DataColumn)
            MyBase.InsertItem(index, item)
            Grid.ColonnaInserita(index, item)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Grid.ColonnaTolta(Me(index))
            MyBase.RemoveItem(index)
        End Sub
        Protected Overrides Sub ClearItems()
            While Count > 0
                RemoveItem(Count - 1)
            End While
        End Sub
    End Class

    ''' <summary>
    ''' The grid: its rows are those of the bound DataView (read on demand, so rows added to the
    ''' table and a changed RowFilter show at once), its columns the predefined C1DataColumns.
    ''' Splits show side by side as one run of columns, a column in the first split that shows it.
    ''' The GroupBy view shows the rows ungrouped, followed by a footer row with the Sum aggregates.
    ''' </summary>
    Public Class C1TrueDBGrid
        Inherits DataGridView

        ''' <summary>A cell that hands the typed text on unparsed: OnCellValuePushed converts it.</summary>
        Private Class Cella
            Inherits DataGridViewTextBoxCell
            Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As DataGridViewCellStyle, formattedValueTypeConverter As System.ComponentModel.TypeConverter, valueTypeConverter As System.ComponentModel.TypeConverter) As Object
                Return formattedValue
            End Function
        End Class

        Private ReadOnly _Columns As C1DataColumnCollection
        Private ReadOnly _Splits As New List(Of Split)
        Private Origine As Object
        Friend Vista As System.Data.DataView
        Private InModifica As DataRowView
        Private RigaCorrente As Integer
        Private _Caption As String = String.Empty, AltezzaTitolo As Integer
        Private _AllowUpdate As Boolean = True, _DataView As DataViewEnum, _MarqueeStyle As MarqueeEnum = MarqueeEnum.DottedCellBorder
        Private Modificata As C1DataColumn, VecchioValore As Object
        Private EditorAgganciato As Control
        Private ReadOnly Suggerimento As New ToolTip

        ''' <summary>
        ''' AllowAddNew and AllowDelete are only stored, because the constructor turns off the
        ''' DataGridView's own add and delete rows. In the library, AllowAddNew shows an add-new row
        ''' at the bottom, and AllowDelete lets the user delete the selected records.
        ''' </summary>
        Public Property AllowAddNew As Boolean
        Public Property AllowDelete As Boolean
        Public Property CellTips As CellTipEnum
        ''' <summary>
        ''' Only stored, and no grouping area is ever drawn. In the library's GroupBy view, this
        ''' shows the area above the grid where grouped column headers are placed.
        ''' </summary>
        Public Property GroupByAreaVisible As Boolean = True
        Public ReadOnly Property GroupedColumns As New Collection(Of C1DataColumn)

        Public Event BeforeColUpdate As BeforeColUpdateEventHandler
        Public Event AfterColUpdate As ColEventHandler
        Public Event ButtonClick As ColEventHandler
        Public Event FetchCellTips As FetchCellTipsEventHandler
        Public Event FetchCellStyle As FetchCellStyleEventHandler

        Public Sub New()
            _Columns = New C1DataColumnCollection(Me)
            _Splits.Add(New Split(New C1DisplayColumn() {}))
            VirtualMode = True
            AutoGenerateColumns = False
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            AllowUserToResizeRows = False
            RowHeadersWidth = 24
            MultiSelect = False
            BackgroundColor = SystemColors.Window
            ShowCellToolTips = False
        End Sub

        Public Shadows ReadOnly Property Columns As C1DataColumnCollection
            Get
                Return _Columns
            End Get
        End Property

        Public ReadOnly Property Splits As ReadOnlyCollection(Of Split)
            Get
                Return _Splits.AsReadOnly
            End Get
        End Property

        ''' <summary>Adds a split at index holding a display column for every column.</summary>
        Public Sub InsertHorizontalSplit(index As Integer)
            _Splits.Insert(index, New Split(_Columns.Select(Function(c) New C1DisplayColumn(Me, c))))
            Disponi()
        End Sub

        Friend Sub ColonnaInserita(index As Integer, col As C1DataColumn)
            col.Grid = Me
            For Each s In _Splits
                s.DisplayColumns.Lista.Insert(index, New C1DisplayColumn(Me, col))
            Next
            MyBase.Columns.Insert(index, New DataGridViewTextBoxColumn With {.SortMode = DataGridViewColumnSortMode.NotSortable, .ValueType = GetType(String), .CellTemplate = New Cella})
            Disponi()
        End Sub

        Friend Sub ColonnaTolta(col As C1DataColumn)
            Dim i As Integer = _Columns.IndexOf(col)
            For Each s In _Splits
                s.DisplayColumns.Lista.RemoveAt(i)
            Next
            MyBase.Columns.RemoveAt(i)
            col.Grid = Nothing
        End Sub

        ''' <summary>The display column of the first split that shows col (else of split 0).</summary>
        Friend Function Mostra(col As C1DataColumn) As C1DisplayColumn
            Dim Tutte = _Splits.Select(Function(s) s.DisplayColumns(col))
            Return If(Tutte.FirstOrDefault(Function(d) d.Visible), Tutte.First)
        End Function

        ''' <summary>Brings the DataGridView columns in line with the C1 columns and splits.</summary>
        Friend Sub Disponi()
            Dim Ordine As New List(Of KeyValuePair(Of Integer, DataGridViewColumn))
            For i As Integer = 0 To _Columns.Count - 1
                Dim c As C1DataColumn = _Columns(i), d As C1DisplayColumn = Mostra(c), g As DataGridViewColumn = MyBase.Columns(i)
                Dim Split As Integer = _Splits.FindIndex(Function(s) s.DisplayColumns(c) Is d)
                g.Visible = d.Visible AndAlso Not (_DataView = DataViewEnum.GroupBy AndAlso GroupedColumns.Contains(c))
                g.Width = Math.Max(d.Width, 5)
                g.HeaderText = c.Caption
                g.ReadOnly = Not _AllowUpdate OrElse d.Locked OrElse d.Button OrElse c.DataField.Length = 0 OrElse c.Tipo() Is GetType(Boolean)
                CType(g, DataGridViewTextBoxColumn).MaxInputLength = If(c.DataWidth > 0, c.DataWidth, 32767)
                Ordine.Add(New KeyValuePair(Of Integer, DataGridViewColumn)(Split * 10000 + i, g))
            Next
            ' Each column in turn goes last. Mono renumbers the columns after every change and
            ' breaks ties at random, so there each gets a new highest index.
            Dim n As Integer = MyBase.Columns.Count
            For Each kv In Ordine.OrderBy(Function(o) o.Key)
                kv.Value.DisplayIndex = If(Type.GetType("Mono.Runtime") Is Nothing, MyBase.Columns.Count - 1, n)
                n += 1
            Next
            Invalidate()
        End Sub

        Public Property AllowUpdate As Boolean
            Get
                Return _AllowUpdate
            End Get
            Set(v As Boolean)
                _AllowUpdate = v
                Disponi()
            End Set
        End Property

        Public Property DataView As DataViewEnum
            Get
                Return _DataView
            End Get
            Set(v As DataViewEnum)
                _DataView = v
                Disponi()
                Aggiorna()
            End Set
        End Property

        ''' <summary>HighlightRow selects whole rows; the other styles select the cell.</summary>
        Public Property MarqueeStyle As MarqueeEnum
            Get
                Return _MarqueeStyle
            End Get
            Set(v As MarqueeEnum)
                _MarqueeStyle = v
                SelectionMode = If(v = MarqueeEnum.HighlightRow, DataGridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.CellSelect)
            End Set
        End Property

        ''' <summary>A caption bar painted above the column headers.</summary>
        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(v As String)
                _Caption = If(v, String.Empty)
                OnFontChanged(EventArgs.Empty)
            End Set
        End Property

        Protected Overrides Sub OnFontChanged(e As EventArgs)
            MyBase.OnFontChanged(e)
            AltezzaTitolo = If(String.IsNullOrEmpty(_Caption), 0, Font.Height + 6)
            ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            ColumnHeadersHeight = Font.Height + 9 + AltezzaTitolo
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If AltezzaTitolo = 0 OrElse Not ColumnHeadersVisible Then Return
            Dim r As New Rectangle(0, 0, ClientSize.Width, AltezzaTitolo)
            e.Graphics.FillRectangle(SystemBrushes.ActiveCaption, r)
            TextRenderer.DrawText(e.Graphics, _Caption, Font, r, SystemColors.ActiveCaptionText, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
        End Sub

        Public Shadows Property DataSource As Object
            Get
                Return Origine
            End Get
            Set(v As Object)
                SetDataBinding(v, String.Empty, True)
            End Set
        End Property

        ''' <summary>Shows a DataView, DataTable or DataSet table through the predefined columns.</summary>
        Public Sub SetDataBinding(dataSource As Object, dataMember As String, holdFields As Boolean)
            ' holdFields and the columns of the bound table are ignored: the grid always shows
            ' exactly the predefined C1DataColumns. In the library, passing False for holdFields
            ' rebuilds the columns from the data source.
            If Vista IsNot Nothing Then RemoveHandler Vista.ListChanged, AddressOf Vista_ListChanged
            Origine = dataSource
            InModifica = Nothing
            If TypeOf dataSource Is DataSet Then dataSource = CType(dataSource, DataSet).Tables(dataMember)
            Vista = If(TypeOf dataSource Is DataTable, CType(dataSource, DataTable).DefaultView, TryCast(dataSource, System.Data.DataView))
            If Vista IsNot Nothing Then AddHandler Vista.ListChanged, AddressOf Vista_ListChanged
            MyBase.RowCount = 0
            RigaCorrente = 0
            Disponi()
            Aggiorna()
        End Sub

        Private Sub Vista_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso e.NewIndex < MyBase.RowCount Then
                InvalidateRow(e.NewIndex)
                If Pie() Then InvalidateRow(MyBase.RowCount - 1)
            Else
                Aggiorna()
            End If
        End Sub

        Private Function Pie() As Boolean
            Return _DataView = DataViewEnum.GroupBy AndAlso _Columns.Any(Function(c) c.Aggregate <> AggregateEnum.None)
        End Function

        ''' <summary>Number of data rows.</summary>
        Public Shadows ReadOnly Property RowCount As Integer
            Get
                Return If(Vista Is Nothing, 0, Vista.Count)
            End Get
        End Property

        ''' <summary>Matches the grid's rows to the view (plus the footer row) and repaints.</summary>
        Private Sub Aggiorna()
            Dim n As Integer = RowCount + If(Pie() AndAlso RowCount > 0, 1, 0)
            If MyBase.RowCount <> n Then
                If IsCurrentCellInEditMode Then CancelEdit()
                MyBase.RowCount = n
            End If
            Invalidate()
        End Sub

        ''' <summary>The current row (index into the bound view).</summary>
        Public Property Row As Integer
            Get
                Return RigaCorrente
            End Get
            Set(v As Integer)
                RigaCorrente = v
                If v >= 0 AndAlso v < RowCount Then
                    Dim c As Integer = If(CurrentCell IsNot Nothing AndAlso CurrentCell.Visible, CurrentCell.ColumnIndex, PrimaVisibile())
                    If c >= 0 Then CurrentCell = Rows(v).Cells(c)
                End If
            End Set
        End Property

        ''' <summary>The current column (index into Columns).</summary>
        Public Property Col As Integer
            Get
                Return Math.Max(0, CurrentCellAddress.X)
            End Get
            Set(v As Integer)
                If RigaCorrente < MyBase.RowCount Then CurrentCell = Rows(RigaCorrente).Cells(v)
            End Set
        End Property

        Private Function PrimaVisibile() As Integer
            Dim c = MyBase.Columns.Cast(Of DataGridViewColumn).Where(Function(x) x.Visible).OrderBy(Function(x) x.DisplayIndex).FirstOrDefault
            Return If(c Is Nothing, -1, c.Index)
        End Function

        Public Sub MoveLast()
            Row = RowCount - 1
        End Sub

        ''' <summary>Ends the cell edit and writes the current row's pending values to the data.</summary>
        Public Sub UpdateData()
            If IsCurrentCellInEditMode Then EndEdit()
            If InModifica IsNot Nothing Then
                Dim r As DataRowView = InModifica
                InModifica = Nothing
                If r.IsEdit Then r.EndEdit()
            End If
        End Sub

        ''' <summary>Stand-in: groups are never collapsed.</summary>
        Public Sub ExpandGroupRow(row As Integer)
        End Sub

        Default Public Shadows ReadOnly Property Item(row As Integer, col As Integer) As Object
            Get
                Return Valore(row, _Columns(col))
            End Get
        End Property

        Friend Function Valore(riga As Integer, col As C1DataColumn) As Object
            If Vista Is Nothing OrElse riga < 0 OrElse riga >= Vista.Count OrElse col.Tipo() Is Nothing Then Return DBNull.Value
            Return Vista(riga)(col.DataField)
        End Function

        ''' <summary>Writes a value into a row as a pending edit, committed by UpdateData or by leaving the row.</summary>
        Friend Sub Scrivi(riga As Integer, col As C1DataColumn, v As Object)
            If Vista Is Nothing OrElse riga < 0 OrElse riga >= Vista.Count OrElse col.Tipo() Is Nothing Then Return
            Dim r As DataRowView = Vista(riga)
            If InModifica IsNot Nothing AndAlso InModifica IsNot r Then UpdateData()
            r(col.DataField) = If(v, DBNull.Value)
            InModifica = r
            If riga < MyBase.RowCount Then InvalidateRow(riga)
        End Sub

        ''' <summary>Text typed in a cell turned into the column's type (a translated description gives its value).</summary>
        Friend Function Converti(col As C1DataColumn, v As Object) As Object
            Dim s As String = TryCast(v, String)
            If s Is Nothing Then Return v
            If s.Trim.Length = 0 Then Return DBNull.Value
            Dim vi As ValueItem = col.ValueItems.Values.FirstOrDefault(Function(x) TypeOf x.DisplayValue Is String AndAlso CStr(x.DisplayValue) = s)
            If col.ValueItems.Translate AndAlso vi IsNot Nothing Then s = Convert.ToString(vi.Value)
            Dim t As Type = col.Tipo()
            Try
                If t Is GetType(Date) Then Return Date.Parse(s, CultureInfo.CurrentCulture)
                If t Is GetType(Boolean) Then Return Boolean.Parse(s)
                If t IsNot Nothing AndAlso t.IsPrimitive Then Return Convert.ChangeType(Double.Parse(s, NumberStyles.Any, CultureInfo.CurrentCulture), t)
                If t Is GetType(Decimal) Then Return Decimal.Parse(s, NumberStyles.Any, CultureInfo.CurrentCulture)
            Catch ex As FormatException
            Catch ex As OverflowException
            End Try
            Return s
        End Function

        Private Shared Function Formato(f As String) As String
            Select Case f
                Case "Short Date" : Return "d"
                Case "Long Date" : Return "D"
                Case "Short Time" : Return "t"
                Case "General Number" : Return ""
                Case "Currency" : Return "C"
                Case "Fixed" : Return "F2"
                Case "Standard" : Return "N2"
                Case "Percent" : Return "P2"
                Case Else : Return f
            End Select
        End Function

        ''' <summary>The text a cell shows for a value: translated, or formatted with NumberFormat.</summary>
        Friend Function Testo(col As C1DataColumn, v As Object) As String
            Dim vi As ValueItem = col.ValueItems.Cerca(v)
            If vi IsNot Nothing AndAlso TypeOf vi.DisplayValue Is Image Then Return String.Empty
            If vi IsNot Nothing AndAlso col.ValueItems.Translate Then Return Convert.ToString(vi.DisplayValue)
            If v Is Nothing OrElse v Is DBNull.Value Then Return String.Empty
            If col.NumberFormat.Length > 0 AndAlso TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Formato(col.NumberFormat), CultureInfo.CurrentCulture)
            Return Convert.ToString(v)
        End Function

        ''' <summary>Sum of a column over the view's rows.</summary>
        Private Function Somma(col As C1DataColumn) As Double
            Dim s As Double = 0
            For i As Integer = 0 To RowCount - 1
                Dim v As Object = Valore(i, col)
                If v IsNot DBNull.Value Then s += Convert.ToDouble(v)
            Next
            Return s
        End Function

        Protected Overrides Sub OnCellValueNeeded(e As DataGridViewCellValueEventArgs)
            MyBase.OnCellValueNeeded(e)
            Dim c As C1DataColumn = _Columns(e.ColumnIndex)
            If e.RowIndex < RowCount Then
                e.Value = Valore(e.RowIndex, c)
            ElseIf c.Aggregate = AggregateEnum.Sum Then
                e.Value = Somma(c)
            ElseIf e.ColumnIndex = PrimaVisibile() Then
                Dim g As C1DataColumn = GroupedColumns.FirstOrDefault
                e.Value = If(g Is Nothing, String.Empty, If(g.GroupInfo.FooterText.Length > 0, g.GroupInfo.FooterText, g.Caption))
            End If
        End Sub

        Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
            If e.ColumnIndex < 0 OrElse e.RowIndex < 0 Then Return
            Dim c As C1DataColumn = _Columns(e.ColumnIndex), d As C1DisplayColumn = Mostra(c)
            Dim Allinea As AlignHorzEnum = d.Style.HorizontalAlignment
            Dim t As Type = If(e.Value Is Nothing OrElse e.Value Is DBNull.Value, c.Tipo(), e.Value.GetType)
            If Allinea = AlignHorzEnum.General Then Allinea = If(t IsNot Nothing AndAlso t IsNot GetType(Boolean) AndAlso (t.IsPrimitive OrElse t Is GetType(Decimal)), AlignHorzEnum.Far, AlignHorzEnum.Near)
            e.CellStyle.Alignment = If(Allinea = AlignHorzEnum.Far, DataGridViewContentAlignment.MiddleRight, If(Allinea = AlignHorzEnum.Center, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleLeft))
            If e.RowIndex >= RowCount Then
                e.CellStyle.Font = New Font(Font, FontStyle.Bold)
                e.CellStyle.BackColor = SystemColors.Control
            ElseIf d.FetchStyle Then
                Dim a As New FetchCellStyleEventArgs With {.Row = e.RowIndex, .Col = e.ColumnIndex}
                RaiseEvent FetchCellStyle(Me, a)
                ' Only ForeColor is taken from the style the handler filled in. A ForegroundImage
                ' or HorizontalAlignment set there is ignored, while the library applies the whole
                ' style returned by FetchCellStyle.
                If Not a.CellStyle.ForeColor.IsEmpty Then e.CellStyle.ForeColor = a.CellStyle.ForeColor
            End If
            ' This runs after FetchCellStyle, so a ForeColor set on the display column's Style
            ' overrides the colour the handler gave. In the library, the handler gets the column's
            ' style as its starting point, so the handler's colour wins.
            If Not d.Style.ForeColor.IsEmpty Then e.CellStyle.ForeColor = d.Style.ForeColor
            e.Value = If(TypeOf e.Value Is String AndAlso e.RowIndex >= RowCount, e.Value, Testo(c, e.Value))
            e.FormattingApplied = True
            MyBase.OnCellFormatting(e)
        End Sub

        ''' <summary>Draws the headers under the caption bar, value-item images, the column's ForegroundImage and the cell buttons.</summary>
        Protected Overrides Sub OnCellPainting(e As DataGridViewCellPaintingEventArgs)
            MyBase.OnCellPainting(e)
            If e.RowIndex = -1 AndAlso e.ColumnIndex >= 0 AndAlso Not e.Handled Then
                e.PaintBackground(e.ClipBounds, False)
                Dim h As New Rectangle(e.CellBounds.X, e.CellBounds.Y + AltezzaTitolo, e.CellBounds.Width, e.CellBounds.Height - AltezzaTitolo)
                TextRenderer.DrawText(e.Graphics, _Columns(e.ColumnIndex).Caption, ColumnHeadersDefaultCellStyle.Font, h, ColumnHeadersDefaultCellStyle.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
                e.Handled = True
            End If
            If e.Handled OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.RowIndex >= RowCount Then Return
            Dim c As C1DataColumn = _Columns(e.ColumnIndex), d As C1DisplayColumn = Mostra(c)
            Dim vi As ValueItem = c.ValueItems.Cerca(Valore(e.RowIndex, c))
            Dim img As Image = If(vi IsNot Nothing, TryCast(vi.DisplayValue, Image), Nothing)
            If img Is Nothing Then img = d.Style.ForegroundImage
            Dim Pulsante As Boolean = d.ButtonAlways OrElse (d.Button AndAlso e.RowIndex = CurrentCellAddress.Y)
            If img Is Nothing AndAlso Not Pulsante Then Return
            e.PaintBackground(e.ClipBounds, True)
            Dim r As Rectangle = e.CellBounds
            r.Inflate(-1, -1)
            If Pulsante Then ControlPaint.DrawButton(e.Graphics, r, ButtonState.Normal)
            If img IsNot Nothing Then
                Dim h As Integer = Math.Min(img.Height, r.Height - 2), w As Integer = Math.Min(r.Width - 2, CInt(img.Width * h / Math.Max(1, img.Height)))
                e.Graphics.DrawImage(img, r.X + (r.Width - w) \ 2, r.Y + (r.Height - h) \ 2, w, h)
            Else
                e.PaintContent(e.ClipBounds)
            End If
            e.Handled = True
        End Sub

        ''' <summary>With CellTips on, a cell under the mouse shows the tip FetchCellTips gives.</summary>
        Protected Overrides Sub OnCellMouseEnter(e As DataGridViewCellEventArgs)
            MyBase.OnCellMouseEnter(e)
            Suggerimento.Hide(Me)
            If CellTips = CellTipEnum.NoCellTips OrElse e.RowIndex < 0 OrElse e.RowIndex >= RowCount Then Return
            Dim a As New FetchCellTipsEventArgs With {.Row = e.RowIndex, .Column = If(e.ColumnIndex < 0, Nothing, Mostra(_Columns(e.ColumnIndex)))}
            RaiseEvent FetchCellTips(Me, a)
            Dim p As Point = PointToClient(Cursor.Position)
            ' Anchored and Floating tips are treated the same way: the tip appears offset from the
            ' mouse pointer and hides after five seconds. In the library, Anchored tips are placed
            ' by the cell and Floating ones follow the mouse.
            If Not String.IsNullOrEmpty(a.CellTip) Then Suggerimento.Show(a.CellTip, Me, p.X + 12, p.Y + 18, 5000)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            Suggerimento.Hide(Me)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Suggerimento.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Sub OnCurrentCellChanged(e As EventArgs)
            If CurrentCellAddress.Y >= 0 AndAlso CurrentCellAddress.Y < RowCount Then
                If InModifica IsNot Nothing AndAlso InModifica IsNot Vista(CurrentCellAddress.Y) Then UpdateData()
                RigaCorrente = CurrentCellAddress.Y
            End If
            MyBase.OnCurrentCellChanged(e)
        End Sub

        ''' <summary>A click on a button cell raises ButtonClick; on an editable Boolean cell it first flips the value.</summary>
        Protected Overrides Sub OnCellClick(e As DataGridViewCellEventArgs)
            MyBase.OnCellClick(e)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.RowIndex >= RowCount Then Return
            Dim c As C1DataColumn = _Columns(e.ColumnIndex), d As C1DisplayColumn = Mostra(c)
            If CurrentCellAddress.Y <> e.RowIndex Then CurrentCell = Rows(e.RowIndex).Cells(e.ColumnIndex)
            RigaCorrente = e.RowIndex
            If d.Button OrElse d.ButtonAlways Then
                RaiseEvent ButtonClick(Me, New ColEventArgs(d))
            ElseIf c.Tipo() Is GetType(Boolean) AndAlso _AllowUpdate AndAlso Not d.Locked Then
                Dim v As Object = Valore(e.RowIndex, c)
                Scrivi(e.RowIndex, c, Not (v IsNot DBNull.Value AndAlso CBool(v)))
                RaiseEvent ButtonClick(Me, New ColEventArgs(d))
            End If
        End Sub

        ''' <summary>A combo cell raises ButtonClick, then offers its value items as suggestions; keys typed in the editor reach KeyDown/KeyPress.</summary>
        Protected Overrides Sub OnEditingControlShowing(e As DataGridViewEditingControlShowingEventArgs)
            MyBase.OnEditingControlShowing(e)
            If EditorAgganciato IsNot e.Control Then
                EditorAgganciato = e.Control
                AddHandler e.Control.KeyDown, Sub(s, k) RaiseEvent KeyDown(Me, k)
                AddHandler e.Control.KeyPress, AddressOf TastoPremuto
            End If
            Dim tb As TextBox = TryCast(e.Control, TextBox)
            If tb Is Nothing Then Return
            Dim c As C1DataColumn = _Columns(CurrentCellAddress.X), vi As ValueItems = c.ValueItems
            tb.AutoCompleteMode = AutoCompleteMode.None
            If vi.Presentation <> PresentationEnum.ComboBox AndAlso vi.Presentation <> PresentationEnum.SortedComboBox Then Return
            RaiseEvent ButtonClick(Me, New ColEventArgs(Mostra(c)))
            ' Any positive value offers all the items, as typing suggestions in the text editor;
            ' there is no drop-down list. In the library, a combo cell opens a list, and
            ' MaxComboItems sets how many of its rows are visible at once.
            If vi.MaxComboItems <= 0 Then Return
            Dim Voci As String() = vi.Values.Select(Function(v) Convert.ToString(If(TypeOf v.DisplayValue Is String, v.DisplayValue, v.Value))).ToArray
            If vi.Presentation = PresentationEnum.SortedComboBox Then Array.Sort(Voci, StringComparer.CurrentCultureIgnoreCase)
            tb.AutoCompleteCustomSource = New AutoCompleteStringCollection
            tb.AutoCompleteCustomSource.AddRange(Voci)
            tb.AutoCompleteSource = AutoCompleteSource.CustomSource
            tb.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        End Sub

        ''' <summary>Raised first, also for the keys typed in a cell editor; a key set to ChrW(0) is dropped.</summary>
        Public Shadows Event KeyDown As KeyEventHandler
        Public Shadows Event KeyPress As KeyPressEventHandler

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
            If Not e.Handled Then MyBase.OnKeyDown(e)
        End Sub

        Private Sub TastoPremuto(sender As Object, e As KeyPressEventArgs)
            RaiseEvent KeyPress(Me, e)
            If e.KeyChar = ChrW(0) Then e.Handled = True
        End Sub

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            TastoPremuto(Me, e)
            If Not e.Handled Then MyBase.OnKeyPress(e)
        End Sub

        Protected Overrides Sub OnCellBeginEdit(e As DataGridViewCellCancelEventArgs)
            MyBase.OnCellBeginEdit(e)
            Modificata = Nothing
        End Sub

        ''' <summary>The typed value goes into the row; BeforeColUpdate and AfterColUpdate follow in OnCellEndEdit.</summary>
        Protected Overrides Sub OnCellValuePushed(e As DataGridViewCellValueEventArgs)
            MyBase.OnCellValuePushed(e)
            If e.RowIndex >= RowCount Then Return
            Dim c As C1DataColumn = _Columns(e.ColumnIndex)
            Dim Vecchio As Object = Valore(e.RowIndex, c), Nuovo As Object = Converti(c, e.Value)
            If Object.Equals(Vecchio, Nuovo) Then Return
            Try
                Scrivi(e.RowIndex, c, Nuovo)
            Catch ex As ArgumentException
                Return
            End Try
            Modificata = c
            VecchioValore = Vecchio
        End Sub

        Protected Overrides Sub OnCellEndEdit(e As DataGridViewCellEventArgs)
            MyBase.OnCellEndEdit(e)
            Dim c As C1DataColumn = Modificata
            Modificata = Nothing
            If c Is Nothing Then Return
            Dim a As New BeforeColUpdateEventArgs(Mostra(c), VecchioValore)
            ' The new value is already in the row when this is raised, and Cancel only writes the
            ' old value back after the edit has ended. In the library, Cancel keeps the cell in
            ' edit mode.
            RaiseEvent BeforeColUpdate(Me, a)
            If a.Cancel Then
                Scrivi(RigaCorrente, c, VecchioValore)
            Else
                RaiseEvent AfterColUpdate(Me, New ColEventArgs(a.Column))
            End If
        End Sub

        Protected Overrides Sub OnDataError(displayErrorDialogIfNoHandler As Boolean, e As DataGridViewDataErrorEventArgs)
            e.ThrowException = False
        End Sub
    End Class

End Namespace
