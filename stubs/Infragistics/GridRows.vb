' Stand-in for the Infragistics WinForms controls used by PriceUpdate: the grid's rows, cells, the
' filter row and the selection collections. Written from PriceUpdate's calls and the public API
' documentation only.
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinEditors

Namespace Infragistics.Win.UltraWinGrid

    ''' <summary>The data rows of the grid's band (the filter row is not among them).</summary>
    Public Class RowsCollection
        Implements IEnumerable
        Private ReadOnly m_grid As UltraGrid
        Friend ReadOnly Items As New List(Of UltraGridRow)
        Private m_filterRow As UltraGridFilterRow
        Private ReadOnly m_filters As ColumnFiltersCollection

        Friend Sub New(ByVal grid As UltraGrid)
            m_grid = grid
            m_filters = New ColumnFiltersCollection(grid)
            m_filterRow = New UltraGridFilterRow(grid)
        End Sub

        Friend Sub Reset(ByVal dataRows As IEnumerable(Of DataRow))
            Items.Clear()
            For Each dr As DataRow In dataRows
                Items.Add(New UltraGridRow(m_grid, Items.Count, dr))
            Next
            m_filterRow = New UltraGridFilterRow(m_grid)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridRow
            Get
                Return Items(index)
            End Get
        End Property
        ''' <summary>The filter row (Index -1) whose cells hold the filter values.</summary>
        Public ReadOnly Property FilterRow As UltraGridFilterRow
            Get
                Return m_filterRow
            End Get
        End Property
        Public ReadOnly Property ColumnFilters As ColumnFiltersCollection
            Get
                Return m_filters
            End Get
        End Property
        ''' <summary>Rows that pass the filters (hidden rows included).</summary>
        Public ReadOnly Property FilteredInNonGroupByRowCount As Integer
            Get
                Return Items.Where(Function(r) Not r.IsFilteredOut).Count()
            End Get
        End Property
        ' The program indexes the result with Item(k), so it is a list.
        Public Function GetFilteredInNonGroupByRows() As List(Of UltraGridRow)
            Return Items.Where(Function(r) Not r.IsFilteredOut).ToList()
        End Function
        Public Function GetEnumerator() As RowEnumerator
            Return New RowEnumerator(Items)
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Walks a collection by index: the rows' and the cells' enumerators.</summary>
    Public Class IndexEnumerator(Of T)
        Implements IEnumerator
        Private ReadOnly m_count As Func(Of Integer)
        Private ReadOnly m_item As Func(Of Integer, T)
        Private m_pos As Integer = -1
        Friend Sub New(ByVal count As Func(Of Integer), ByVal item As Func(Of Integer, T))
            m_count = count
            m_item = item
        End Sub
        Public ReadOnly Property Current As T
            Get
                Return m_item(m_pos)
            End Get
        End Property
        Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            m_pos += 1
            Return m_pos < m_count()
        End Function
        Public Sub Reset() Implements IEnumerator.Reset
            m_pos = -1
        End Sub
    End Class

    Public Class RowEnumerator
        Inherits IndexEnumerator(Of UltraGridRow)
        Friend Sub New(ByVal items As List(Of UltraGridRow))
            MyBase.New(Function() items.Count, Function(i) items(i))
        End Sub
    End Class

    ''' <summary>The filters of the filter row.</summary>
    Public Class ColumnFiltersCollection
        Private ReadOnly m_grid As UltraGrid
        Friend Sub New(ByVal grid As UltraGrid)
            m_grid = grid
        End Sub
        ''' <summary>Empties every filter-row cell and shows all rows again.</summary>
        Public Sub ClearAllFilters()
            m_grid.ClearFilters()
        End Sub
    End Class

    ''' <summary>A data row: its cells hold the bound DataRow's values.</summary>
    Public Class UltraGridRow
        Protected ReadOnly m_grid As UltraGrid
        Private ReadOnly m_index As Integer
        Private ReadOnly m_dataRow As DataRow
        Private m_cells As CellsCollection
        Private m_appearance As Appearance
        Private m_hidden As Boolean
        Friend m_filteredOut As Boolean

        Friend Sub New(ByVal grid As UltraGrid, ByVal index As Integer, ByVal dataRow As DataRow)
            m_grid = grid
            m_index = index
            m_dataRow = dataRow
        End Sub

        ''' <summary>The row's position among the data rows; -1 for the filter row.</summary>
        Public Overridable ReadOnly Property Index As Integer
            Get
                Return m_index
            End Get
        End Property
        Friend ReadOnly Property DataRow As DataRow
            Get
                Return m_dataRow
            End Get
        End Property
        Public ReadOnly Property Band As UltraGridBand
            Get
                Return m_grid.DisplayLayout.Bands(0)
            End Get
        End Property
        Public Overridable ReadOnly Property IsFilterRow As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property Cells As CellsCollection
            Get
                If m_cells Is Nothing Then m_cells = New CellsCollection(Me)
                Return m_cells
            End Get
        End Property
        Friend ReadOnly Property CellsIfCreated As CellsCollection
            Get
                Return m_cells
            End Get
        End Property
        Friend ReadOnly Property Grid As UltraGrid
            Get
                Return m_grid
            End Get
        End Property
        Public ReadOnly Property Appearance As Appearance
            Get
                If m_appearance Is Nothing Then
                    m_appearance = New Appearance()
                    AddHandler m_appearance.Changed, Sub(s, e) m_grid.InvalidateRow(Me)
                End If
                Return m_appearance
            End Get
        End Property
        Friend ReadOnly Property AppearanceIfCreated As Appearance
            Get
                Return m_appearance
            End Get
        End Property
        ''' <summary>Hidden rows are not shown; this is separate from filtering.</summary>
        Public Property Hidden As Boolean
            Get
                Return m_hidden
            End Get
            Set(value As Boolean)
                m_hidden = value
                m_grid.SyncRowVisibility(Me)
            End Set
        End Property
        ''' <summary>True when the row fails the filter row's values.</summary>
        Public ReadOnly Property IsFilteredOut As Boolean
            Get
                Return m_filteredOut
            End Get
        End Property

        Friend Overridable Function GetValue(ByVal col As UltraGridColumn) As Object
            If m_dataRow Is Nothing OrElse m_dataRow.RowState = DataRowState.Deleted OrElse m_dataRow.RowState = DataRowState.Detached Then Return DBNull.Value
            Return m_dataRow(col.Index)
        End Function
        Friend Overridable Sub StoreValue(ByVal col As UltraGridColumn, ByVal value As Object)
            m_dataRow(col.Index) = value
        End Sub
    End Class

    ''' <summary>The filter row: Index -1, its cells take the filter values.</summary>
    Public Class UltraGridFilterRow
        Inherits UltraGridRow
        Private ReadOnly m_values As New Dictionary(Of UltraGridColumn, Object)

        Friend Sub New(ByVal grid As UltraGrid)
            MyBase.New(grid, -1, Nothing)
        End Sub
        Public Overrides ReadOnly Property Index As Integer
            Get
                Return -1
            End Get
        End Property
        Public Overrides ReadOnly Property IsFilterRow As Boolean
            Get
                Return True
            End Get
        End Property
        Friend Overrides Function GetValue(ByVal col As UltraGridColumn) As Object
            Dim v As Object = Nothing
            If m_values.TryGetValue(col, v) Then Return v
            Return DBNull.Value
        End Function
        Friend Overrides Sub StoreValue(ByVal col As UltraGridColumn, ByVal value As Object)
            m_values(col) = If(value, DBNull.Value)
        End Sub
        Friend Sub ClearValues()
            m_values.Clear()
        End Sub
        ''' <summary>The filters set: column and value, empty ones left out.</summary>
        Friend Function ActiveFilters() As List(Of KeyValuePair(Of UltraGridColumn, Object))
            Return m_values.Where(Function(p) Not (p.Value Is Nothing OrElse TypeOf p.Value Is DBNull OrElse p.Value.ToString() = "")).ToList()
        End Function
    End Class

    Public Class CellsCollection
        Implements IEnumerable
        Private ReadOnly m_row As UltraGridRow
        Private ReadOnly m_cells As UltraGridCell()

        Friend Sub New(ByVal row As UltraGridRow)
            m_row = row
            m_cells = New UltraGridCell(row.Band.Columns.Count - 1) {}
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return m_cells.Length
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridCell
            Get
                If m_cells(index) Is Nothing Then m_cells(index) = New UltraGridCell(m_row, m_row.Band.Columns(index))
                Return m_cells(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal key As String) As UltraGridCell
            Get
                Return Item(m_row.Band.Columns(key).Index)
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal column As UltraGridColumn) As UltraGridCell
            Get
                Return Item(column.Index)
            End Get
        End Property
        Friend Function IfCreated(ByVal index As Integer) As UltraGridCell
            Return If(index < m_cells.Length, m_cells(index), Nothing)
        End Function
        Public Function Exists(ByVal key As String) As Boolean
            Return m_row.Band.Columns.Exists(key)
        End Function
        Public Function GetEnumerator() As CellEnumerator
            Return New CellEnumerator(Me)
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class CellEnumerator
        Inherits IndexEnumerator(Of UltraGridCell)
        Friend Sub New(ByVal cells As CellsCollection)
            MyBase.New(Function() cells.Count, Function(i) cells(i))
        End Sub
    End Class

    Public Class UltraGridCell
        Private ReadOnly m_row As UltraGridRow
        Private ReadOnly m_column As UltraGridColumn
        Private m_appearance As Appearance

        Friend Sub New(ByVal row As UltraGridRow, ByVal column As UltraGridColumn)
            m_row = row
            m_column = column
        End Sub

        Public ReadOnly Property Row As UltraGridRow
            Get
                Return m_row
            End Get
        End Property
        Public ReadOnly Property Column As UltraGridColumn
            Get
                Return m_column
            End Get
        End Property
        Public Property Tag As Object
        ''' <summary>Set for a cell to edit through that control (an UltraNumericEditor gives an EditorWithMask).</summary>
        Public Property EditorComponent As Object
        ''' <summary>
        ''' In this stub, setting Activation on a cell is ignored, and the getter always gives the
        ''' column's CellActivation (AllowEdit for the filter row), unlike Infragistics, where a
        ''' cell's own Activation can be set.
        ''' </summary>
        Public Property Activation As Activation
            Get
                If m_row.IsFilterRow Then Return Activation.AllowEdit
                Return m_column.CellActivation
            End Get
            Set(value As Activation)
            End Set
        End Property

        Public ReadOnly Property Appearance As Appearance
            Get
                If m_appearance Is Nothing Then
                    m_appearance = New Appearance()
                    AddHandler m_appearance.Changed, Sub(s, e) m_row.Grid.InvalidateCell(Me)
                End If
                Return m_appearance
            End Get
        End Property
        Friend ReadOnly Property AppearanceIfCreated As Appearance
            Get
                Return m_appearance
            End Get
        End Property

        ''' <summary>The cell's value (DBNull.Value when empty). Setting it raises BeforeCellUpdate and AfterCellUpdate.</summary>
        Public Property Value As Object
            Get
                Return m_row.GetValue(m_column)
            End Get
            Set(value As Object)
                m_row.Grid.SetCellValue(Me, value)
            End Set
        End Property
        ''' <summary>
        ''' This stub ignores storeInUndo and just sets the value as the Value setter does, unlike
        ''' Infragistics, where that flag decides whether the change goes into the grid's undo
        ''' history.
        ''' </summary>
        Public Function SetValue(ByVal value As Object, ByVal storeInUndo As Boolean) As Boolean
            Return m_row.Grid.SetCellValue(Me, value)
        End Function
        ''' <summary>The text shown; while in edit mode, the text being edited.</summary>
        Public ReadOnly Property Text As String
            Get
                If IsInEditMode Then Return m_row.Grid.EditText
                Return UltraGrid.FormatValue(Value)
            End Get
        End Property

        Public Property Selected As Boolean
            Get
                Return m_row.Grid.Selected.Cells.Contains(Me)
            End Get
            Set(value As Boolean)
                m_row.Grid.SetCellSelected(Me, value)
            End Set
        End Property
        Public Sub Activate()
            m_row.Grid.ActiveCell = Me
        End Sub
        Public ReadOnly Property IsInEditMode As Boolean
            Get
                Return m_row.Grid.EditingCell Is Me
            End Get
        End Property
        ''' <summary>False for cells of Activation.Disabled columns (filter cells can always be edited).</summary>
        Public ReadOnly Property CanEnterEditMode As Boolean
            Get
                Return Activation = Activation.AllowEdit AndAlso Not m_column.Hidden AndAlso Not m_row.Hidden
            End Get
        End Property

        Public Property SelStart As Integer
            Get
                Return EditorResolved.SelectionStart
            End Get
            Set(value As Integer)
                Dim ed As EmbeddableEditorBase = EditorResolved
                ed.SelectionStart = value
                ed.SelectionLength = 0
            End Set
        End Property

        ''' <summary>The editor used for this cell; its selection members act on the edit text while the cell is in edit mode.</summary>
        Public ReadOnly Property EditorResolved As EmbeddableEditorBase
            Get
                Dim g As UltraGrid = m_row.Grid
                Dim box As Func(Of TextBox) = Function() If(g.EditingCell Is Me, g.EditBoxControl, Nothing)
                If TypeOf EditorComponent Is UltraNumericEditor Then Return New EditorWithMask(box)
                Return New EmbeddableEditorBase(box)
            End Get
        End Property
    End Class

    ''' <summary>The selected cells.</summary>
    Public Class Selected
        Private ReadOnly m_cells As SelectedCellsCollection

        Friend Sub New(ByVal grid As UltraGrid)
            m_cells = New SelectedCellsCollection(grid)
        End Sub
        Public ReadOnly Property Cells As SelectedCellsCollection
            Get
                Return m_cells
            End Get
        End Property
    End Class

    Public Class SelectedCellsCollection
        Implements IEnumerable
        Private ReadOnly m_grid As UltraGrid
        Friend ReadOnly Items As New List(Of UltraGridCell)

        ''' <param name="grid">The grid whose selection this is; Nothing for a proposed selection.</param>
        Friend Sub New(ByVal grid As UltraGrid)
            m_grid = grid
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridCell
            Get
                Return Items(index)
            End Get
        End Property
        Public Function Contains(ByVal cell As UltraGridCell) As Boolean
            Return Items.Contains(cell)
        End Function
        ''' <summary>Unselects every cell, through the grid's BeforeSelectChange.</summary>
        Public Sub Clear()
            If m_grid IsNot Nothing Then m_grid.ChangeSelection(New List(Of UltraGridCell)) Else Items.Clear()
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
