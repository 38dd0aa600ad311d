' Stand-in for the Infragistics WinForms controls used by PriceUpdate: the UltraGrid control, shown
' through a DataGridView (unbound, virtual mode) with its own active cell, selection, edit mode,
' filter row and key handling. Written from PriceUpdate's calls and the public API documentation only.
'
' Entry points for driving it as a user would:
'  - keys: the protected OnKeyDown / OnKeyPress (a real keystroke in the grid or in its editing text
'    box goes through them too): the KeyDown / KeyPress events first, then, unless handled, the
'    grid's own action;
'  - double click: the protected OnDoubleClickCell;
'  - column header drag: DragColumnHeader (a header dropped on another column comes here);
'  - column chooser: ShowColumnChooser (the button at the top-left corner calls it);
'  - filter: typing into the filter row's cells, or DisplayLayout.Rows.FilterRow.Cells(i).Value.
Imports System.ComponentModel
Imports System.Globalization
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinEditors

Namespace Infragistics.Win.UltraWinGrid

    Public Class UltraGrid
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly m_view As GridView
        Private ReadOnly m_edit As EditBox
        Private ReadOnly m_chooserButton As Button
        Private ReadOnly m_layout As UltraGridLayout
        Private ReadOnly m_rows As RowsCollection
        Private ReadOnly m_selected As Selected
        Private ReadOnly m_scrollRegion As ColScrollRegion
        Private m_dataSource As Object
        Private m_activeCell As UltraGridCell
        Private m_activeRow As UltraGridRow
        Private m_editCell As UltraGridCell
        Private m_editOriginal As String
        Private m_anchor As UltraGridCell
        Private m_sync As Integer
        Private m_updating As Integer
        Private m_committing As Boolean
        Private m_mouse As Integer
        Private m_selectionPending As Boolean
        Private ReadOnly m_fonts As New Dictionary(Of String, Font)
        Private ReadOnly m_viewCols As New List(Of UltraGridColumn)
        Private Shared ReadOnly IsMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

        Public Event AfterCellUpdate(ByVal sender As Object, ByVal e As CellEventArgs)
        Public Event BeforeCellUpdate(ByVal sender As Object, ByVal e As BeforeCellUpdateEventArgs)
        Public Event AfterColPosChanged(ByVal sender As Object, ByVal e As AfterColPosChangedEventArgs)
        Public Event BeforeColPosChanged(ByVal sender As Object, ByVal e As BeforeColPosChangedEventArgs)
        Public Event AfterRowActivate(ByVal sender As Object, ByVal e As EventArgs)
        Public Event AfterRowFilterChanged(ByVal sender As Object, ByVal e As AfterRowFilterChangedEventArgs)
        Public Event BeforeColumnChooserDisplayed(ByVal sender As Object, ByVal e As BeforeColumnChooserDisplayedEventArgs)
        Public Event BeforeSelectChange(ByVal sender As Object, ByVal e As BeforeSelectChangeEventArgs)
        Public Event AfterSelectChange(ByVal sender As Object, ByVal e As AfterSelectChangeEventArgs)
        Public Event DoubleClickCell(ByVal sender As Object, ByVal e As DoubleClickCellEventArgs)
        Public Event AfterEnterEditMode(ByVal sender As Object, ByVal e As EventArgs)
        Public Event AfterExitEditMode(ByVal sender As Object, ByVal e As EventArgs)
        Public Event AfterCellActivate(ByVal sender As Object, ByVal e As EventArgs)

        Public Sub New()
            m_layout = New UltraGridLayout(Me)
            m_rows = New RowsCollection(Me)
            m_selected = New Selected(Me)
            m_scrollRegion = New ColScrollRegion(Me)
            m_view = New GridView(Me)
            m_edit = New EditBox(Me)
            m_chooserButton = New Button With {.Visible = False, .TabStop = False, .Text = "...", .FlatStyle = FlatStyle.Flat, .Font = New Font(FontFamily.GenericSansSerif, 6.0F)}
            AddHandler m_chooserButton.Click, Sub(s, e) ShowColumnChooser()
            Controls.Add(m_edit)
            Controls.Add(m_chooserButton)
            Controls.Add(m_view)
            SetStyle(ControlStyles.Selectable, True)
            Size = New Size(300, 200)
            AddHandler m_view.CellValueNeeded, AddressOf View_CellValueNeeded
            AddHandler m_view.CellFormatting, AddressOf View_CellFormatting
            AddHandler m_view.CurrentCellChanged, AddressOf View_CurrentCellChanged
            AddHandler m_view.SelectionChanged, AddressOf View_SelectionChanged
            AddHandler m_view.CellDoubleClick, AddressOf View_CellDoubleClick
            AddHandler m_view.Scroll, Sub(s, e) PositionEditBox()
            AddHandler m_view.ColumnWidthChanged, AddressOf View_ColumnWidthChanged
            AddHandler m_view.Resize, Sub(s, e) PositionEditBox()
        End Sub

        ' ================= public surface =================

        Public ReadOnly Property DisplayLayout As UltraGridLayout
            Get
                Return m_layout
            End Get
        End Property
        Public ReadOnly Property Rows As RowsCollection
            Get
                Return m_rows
            End Get
        End Property
        Public ReadOnly Property Selected As Selected
            Get
                Return m_selected
            End Get
        End Property
        Public ReadOnly Property ActiveColScrollRegion As ColScrollRegion
            Get
                Return m_scrollRegion
            End Get
        End Property
        ''' <summary>
        ''' Only stored here; the DataGridView drawing never reads it, unlike the real grid, where
        ''' it switches themed rendering of the grid's elements.
        ''' </summary>
        Public Property UseOsThemes As DefaultableBoolean
        ''' <summary>The text box used while a cell is in edit mode.</summary>
        Public ReadOnly Property EditBoxControl As TextBox
            Get
                Return m_edit
            End Get
        End Property

        ''' <summary>A DataTable (or DataView / DataSet); Nothing unbinds.</summary>
        Public Property DataSource As Object
            Get
                Return m_dataSource
            End Get
            Set(value As Object)
                CancelEdit()
                m_dataSource = value
                Bind()
            End Set
        End Property
        Public Property DataMember As String

        Public Property ActiveCell As UltraGridCell
            Get
                Return m_activeCell
            End Get
            Set(value As UltraGridCell)
                ActivateCell(value, False)
            End Set
        End Property
        Public Property ActiveRow As UltraGridRow
            Get
                If m_activeCell IsNot Nothing Then Return m_activeCell.Row
                Return m_activeRow
            End Get
            Set(value As UltraGridRow)
                If value Is ActiveRow AndAlso m_activeCell Is Nothing Then Return
                If m_editCell IsNot Nothing AndAlso Not CommitEdit() Then CancelEdit()
                Dim old As UltraGridRow = ActiveRow
                If m_activeCell IsNot Nothing Then InvalidateCell(m_activeCell)
                m_activeCell = Nothing
                m_activeRow = value
                SyncCurrentCell()
                If value IsNot Nothing AndAlso value IsNot old Then RaiseEvent AfterRowActivate(Me, EventArgs.Empty)
            End Set
        End Property

        Public ReadOnly Property IsUpdating As Boolean
            Get
                Return m_updating > 0
            End Get
        End Property
        Public Sub BeginUpdate()
            m_updating += 1
        End Sub
        Public Sub EndUpdate()
            EndUpdate(True)
        End Sub
        Public Sub EndUpdate(ByVal invalidate As Boolean)
            If m_updating > 0 Then m_updating -= 1
            If m_updating = 0 AndAlso invalidate Then m_view.Invalidate()
        End Sub
        ''' <summary>Cell values are written straight to the bound rows, so this only ends pending row edits.</summary>
        Public Sub UpdateData()
            For Each r As UltraGridRow In m_rows.Items
                If r.DataRow IsNot Nothing AndAlso r.DataRow.RowState <> DataRowState.Detached Then r.DataRow.EndEdit()
            Next
        End Sub
        ''' <summary>
        ''' The body is empty here, so nothing is deferred between BeginInit and EndInit, unlike the
        ''' real grid, which holds back layout work until EndInit.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ' ================= binding and view =================

        Private Sub Bind()
            m_activeCell = Nothing : m_activeRow = Nothing : m_anchor = Nothing
            m_selected.Cells.Items.Clear()
            Dim table As DataTable = Nothing
            Dim dataRows As New List(Of DataRow)
            ' Only a DataView, DataTable or DataSet is read here; any other source, such as a list
            ' of objects that the real grid can bind, leaves this grid with no columns and no
            ' rows.
            If TypeOf m_dataSource Is DataView Then
                Dim dv As DataView = CType(m_dataSource, DataView)
                table = dv.Table
                For Each rv As DataRowView In dv
                    dataRows.Add(rv.Row)
                Next
            Else
                If TypeOf m_dataSource Is DataTable Then table = CType(m_dataSource, DataTable)
                If TypeOf m_dataSource Is DataSet Then
                    Dim ds As DataSet = CType(m_dataSource, DataSet)
                    ' One table of a DataSet becomes the single band here; the real grid also
                    ' shows the set's relations as child bands, which this stub never builds.
                    If ds.Tables.Count > 0 Then table = If(String.IsNullOrEmpty(DataMember), ds.Tables(0), ds.Tables(DataMember))
                End If
                If table IsNot Nothing Then
                    For Each dr As DataRow In table.Rows
                        If dr.RowState <> DataRowState.Deleted Then dataRows.Add(dr)
                    Next
                End If
            End If
            Dim band As UltraGridBand = m_layout.Bands(0)
            Dim cols As New List(Of UltraGridColumn)
            If table IsNot Nothing Then
                For Each dc As DataColumn In table.Columns
                    cols.Add(New UltraGridColumn(band, dc.ColumnName, cols.Count, dc.DataType))
                Next
            End If
            band.SetColumns(cols)
            m_rows.Reset(dataRows)
            RebuildView()
        End Sub

        ''' <summary>Recreates the view's columns and rows from the model.</summary>
        Friend Sub RebuildView()
            CancelEdit()
            m_sync += 1
            Try
                m_view.CurrentCell = Nothing
                m_view.Rows.Clear()
                m_view.Columns.Clear()
                m_viewCols.Clear()
                m_viewCols.AddRange(m_layout.Bands(0).Columns.Items)
                For Each c As UltraGridColumn In m_layout.Bands(0).Columns
                    Dim vc As New DataGridViewTextBoxColumn With {.Name = c.Key, .HeaderText = c.Header.Caption, .SortMode = DataGridViewColumnSortMode.NotSortable, .Width = c.StoredWidth, .ValueType = GetType(String)}
                    If c.IsNumeric Then vc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    m_view.Columns.Add(vc)
                Next
                If m_view.Columns.Count > 0 Then
                    m_view.RowCount = m_rows.Count + 1
                    m_view.Rows(0).Frozen = True
                    m_view.Rows(0).DefaultCellStyle.BackColor = Color.FromArgb(255, 255, 225)
                    For Each r As UltraGridRow In m_rows.Items
                        If r.Hidden OrElse r.IsFilteredOut Then m_view.Rows(r.Index + 1).Visible = False
                    Next
                End If
            Finally
                m_sync -= 1
            End Try
            ApplyLayoutToView()
            SyncColumnsToView()
        End Sub

        ''' <summary>Applies the layout's view settings: filter row, row selectors, chooser button, column moving.</summary>
        Friend Sub ApplyLayoutToView()
            If m_view Is Nothing Then Return
            m_sync += 1
            Try
                m_view.RowHeadersVisible = m_layout.RowSelectorsShown
                m_view.AllowUserToOrderColumns = m_layout.ColumnMovingAllowed
                If m_view.RowCount > 0 Then
                    Dim show As Boolean = m_layout.FilterRowShown
                    If Not show AndAlso m_view.CurrentCell IsNot Nothing AndAlso m_view.CurrentCell.RowIndex = 0 Then m_view.CurrentCell = Nothing
                    If m_view.Rows(0).Visible <> show Then m_view.Rows(0).Visible = show
                End If
            Catch ex As InvalidOperationException
            Finally
                m_sync -= 1
            End Try
            m_chooserButton.Visible = m_layout.ChooserButtonShown
            m_chooserButton.Bounds = New Rectangle(1, 1, Math.Max(8, m_view.RowHeadersWidth - 2), Math.Max(8, m_view.ColumnHeadersHeight - 2))
            If m_chooserButton.Visible Then m_chooserButton.BringToFront()
        End Sub

        ''' <summary>
        ''' Shows the model's columns in the view: the view column at display position j shows the
        ''' model column at visible position j (caption, width, hidden state), and the leading fixed
        ''' columns are frozen. View columns are never reordered by code (display-index writes are
        ''' not reliable across runtimes); only a user's drag reorders them, and the mapping follows.
        ''' </summary>
        Friend Sub SyncColumnsToView()
            Dim n As Integer = m_layout.Bands(0).Columns.Count
            If m_view.Columns.Count <> n OrElse m_viewCols.Count <> n Then Return
            Dim order As List(Of UltraGridColumn) = m_layout.Bands(0).OrderedColumns()
            Dim byDisplay As List(Of DataGridViewColumn) = m_view.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(vc) vc.DisplayIndex).ToList()
            Dim fixedCount As Integer = 0
            While fixedCount < n AndAlso order(fixedCount).Header.Fixed
                fixedCount += 1
            End While
            m_sync += 1
            Try
                ' Keep the view columns in index order (so a display-index change is one move).
                If m_view.Columns.Cast(Of DataGridViewColumn)().Any(Function(vc) vc.DisplayIndex <> vc.Index) Then
                    Try
                        For j As Integer = n - 1 To 0 Step -1
                            If byDisplay(j).Frozen Then byDisplay(j).Frozen = False
                        Next
                        For j As Integer = 0 To n - 1
                            m_view.Columns(j).DisplayIndex = j
                        Next
                    Catch ex As InvalidOperationException
                        ' Refused inside the view's own ColumnDisplayIndexChanged: done once it has finished.
                        If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf SyncColumnsToView))
                    End Try
                    byDisplay = m_view.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(vc) vc.DisplayIndex).ToList()
                End If
                For j As Integer = n - 1 To fixedCount Step -1
                    If byDisplay(j).Frozen Then byDisplay(j).Frozen = False
                Next
                For j As Integer = 0 To n - 1
                    Dim vc As DataGridViewColumn = byDisplay(j)
                    Dim c As UltraGridColumn = order(j)
                    m_viewCols(vc.Index) = c
                    If vc.HeaderText <> c.Header.Caption Then vc.HeaderText = c.Header.Caption
                    If vc.Width <> c.StoredWidth Then vc.Width = Math.Max(2, c.StoredWidth)
                    vc.DefaultCellStyle.Alignment = If(c.IsNumeric, DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.MiddleLeft)
                    If vc.Visible = c.Hidden Then
                        If c.Hidden AndAlso m_view.CurrentCell IsNot Nothing AndAlso m_view.CurrentCell.ColumnIndex = vc.Index Then m_view.CurrentCell = Nothing
                        vc.Visible = Not c.Hidden
                    End If
                Next
                For j As Integer = 0 To fixedCount - 1
                    If Not byDisplay(j).Frozen Then byDisplay(j).Frozen = True
                Next
            Catch ex As InvalidOperationException
            Finally
                m_sync -= 1
            End Try
            If m_updating = 0 Then m_view.Invalidate()
            SyncCurrentCell()
            PositionEditBox()
        End Sub

        ''' <summary>The view column showing a model column (-1 when none).</summary>
        Private Function ViewIndexOf(ByVal c As UltraGridColumn) As Integer
            Return m_viewCols.IndexOf(c)
        End Function
        Private Function ModelColumnAt(ByVal viewCol As Integer) As UltraGridColumn
            If viewCol < 0 OrElse viewCol >= m_viewCols.Count Then Return Nothing
            Return m_viewCols(viewCol)
        End Function

        Private Sub View_ColumnWidthChanged(ByVal sender As Object, ByVal e As DataGridViewColumnEventArgs)
            If m_sync = 0 Then
                Dim c As UltraGridColumn = ModelColumnAt(e.Column.Index)
                If c IsNot Nothing Then c.StoredWidth = e.Column.Width
            End If
            PositionEditBox()
        End Sub

        Friend Sub AutoResizeViewColumns()
            Try
                m_view.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells)
                For Each vc As DataGridViewColumn In m_view.Columns
                    Dim c As UltraGridColumn = ModelColumnAt(vc.Index)
                    If c IsNot Nothing Then c.StoredWidth = vc.Width
                Next
            Catch ex As Exception
            End Try
        End Sub
        Friend Sub ScrollColumnIntoView(ByVal c As UltraGridColumn)
            Dim vi As Integer = If(c Is Nothing, -1, ViewIndexOf(c))
            If vi < 0 Then Return
            Dim vc As DataGridViewColumn = m_view.Columns(vi)
            If Not vc.Visible OrElse vc.Frozen OrElse vc.Displayed Then Return
            Try
                m_view.FirstDisplayedScrollingColumnIndex = vi
            Catch ex As Exception
            End Try
        End Sub

        Friend Sub SyncRowVisibility(ByVal r As UltraGridRow)
            If r.IsFilterRow OrElse r.Index + 1 >= m_view.RowCount Then Return
            Dim show As Boolean = Not r.Hidden AndAlso Not r.IsFilteredOut
            Dim vr As DataGridViewRow = m_view.Rows(r.Index + 1)
            If vr.Visible = show Then Return
            m_sync += 1
            Try
                If Not show Then
                    If m_editCell IsNot Nothing AndAlso m_editCell.Row Is r Then CancelEdit()
                    If m_view.CurrentCell IsNot Nothing AndAlso m_view.CurrentCell.RowIndex = r.Index + 1 Then m_view.CurrentCell = Nothing
                End If
                vr.Visible = show
            Catch ex As InvalidOperationException
            Finally
                m_sync -= 1
            End Try
        End Sub

        Friend Sub InvalidateView()
            If m_updating = 0 Then m_view.Invalidate()
        End Sub
        Friend Sub InvalidateCell(ByVal cell As UltraGridCell)
            If m_updating > 0 Then Return
            Dim r As Integer = cell.Row.Index + 1
            Dim vi As Integer = ViewIndexOf(cell.Column)
            If r < m_view.RowCount AndAlso vi >= 0 Then m_view.InvalidateCell(vi, r)
        End Sub
        Friend Sub InvalidateRow(ByVal row As UltraGridRow)
            If m_updating > 0 Then Return
            Dim r As Integer = row.Index + 1
            If r < m_view.RowCount Then m_view.InvalidateRow(r)
        End Sub

        ''' <summary>The model row shown in a view row.</summary>
        Private Function RowAt(ByVal viewRow As Integer) As UltraGridRow
            If viewRow = 0 Then Return m_rows.FilterRow
            If viewRow > 0 AndAlso viewRow - 1 < m_rows.Count Then Return m_rows(viewRow - 1)
            Return Nothing
        End Function
        Private Function CellAt(ByVal viewRow As Integer, ByVal viewCol As Integer) As UltraGridCell
            Dim r As UltraGridRow = RowAt(viewRow)
            Dim c As UltraGridColumn = ModelColumnAt(viewCol)
            If r Is Nothing OrElse c Is Nothing Then Return Nothing
            Return r.Cells(c)
        End Function

        Friend Shared Function FormatValue(ByVal value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End Function

        Private Sub View_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs)
            Dim r As UltraGridRow = RowAt(e.RowIndex)
            Dim c As UltraGridColumn = ModelColumnAt(e.ColumnIndex)
            If r Is Nothing OrElse c Is Nothing Then Return
            e.Value = FormatValue(r.GetValue(c))
        End Sub

        ''' <summary>Paints the band's cell, row and cell appearances: back and fore colours (active cell over cell over row over band) and bold.</summary>
        Private Sub View_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex <= 0 OrElse e.ColumnIndex < 0 Then Return
            Dim r As UltraGridRow = RowAt(e.RowIndex)
            If r Is Nothing Then Return
            Dim ra As Appearance = r.AppearanceIfCreated
            Dim cells As CellsCollection = r.CellsIfCreated
            Dim mcol As UltraGridColumn = ModelColumnAt(e.ColumnIndex)
            If mcol Is Nothing Then Return
            Dim cell As UltraGridCell = If(cells Is Nothing, Nothing, cells.IfCreated(mcol.Index))
            Dim ca As Appearance = If(cell Is Nothing, Nothing, cell.AppearanceIfCreated)
            Dim back As Color = m_layout.Bands(0).Override.CellAppearance.BackColor, fore As Color = Color.Empty
            If ra IsNot Nothing Then fore = ra.ForeColor
            If ra IsNot Nothing AndAlso Not ra.BackColor.IsEmpty Then back = ra.BackColor
            If ca IsNot Nothing Then
                If Not ca.BackColor.IsEmpty Then back = ca.BackColor
                If Not ca.ForeColor.IsEmpty Then fore = ca.ForeColor
            End If
            If Not back.IsEmpty Then e.CellStyle.BackColor = back
            If Not fore.IsEmpty Then e.CellStyle.ForeColor = fore : e.CellStyle.SelectionForeColor = fore
            If cell IsNot Nothing AndAlso cell Is m_activeCell Then
                ' The active cell: the grid override's ActiveCellAppearance over its cell and row (selection colours stay).
                Dim aa As Appearance = m_layout.Override.ActiveCellAppearance
                If Not aa.BackColor.IsEmpty Then e.CellStyle.BackColor = aa.BackColor
                If Not aa.ForeColor.IsEmpty Then e.CellStyle.ForeColor = aa.ForeColor
            End If
            Dim fd As FontData = Nothing
            If ca IsNot Nothing AndAlso ca.HasFontData Then fd = ca.FontData
            If fd Is Nothing AndAlso ra IsNot Nothing AndAlso ra.HasFontData Then fd = ra.FontData
            If fd IsNot Nothing Then
                Dim baseFont As Font = If(e.CellStyle.Font, m_view.Font)
                Dim key As String = baseFont.Name & "|" & baseFont.SizeInPoints & "|" & baseFont.Style & "|" & fd.Name & "|" & fd.SizeInPoints & "|" & fd.Bold & fd.Italic & fd.Underline & fd.Strikeout
                Dim f As Font = Nothing
                If Not m_fonts.TryGetValue(key, f) Then f = fd.Apply(baseFont) : m_fonts(key) = f
                e.CellStyle.Font = f
            End If
        End Sub

        ' ================= active cell and selection =================

        ''' <summary>Makes a cell active, ending any edit first. Returns False when the edit could not be committed (user moves only).</summary>
        Friend Function ActivateCell(ByVal cell As UltraGridCell, ByVal byUser As Boolean) As Boolean
            If cell Is m_activeCell Then SyncCurrentCell() : Return True
            If m_editCell IsNot Nothing AndAlso Not CommitEdit() Then
                If byUser Then SyncCurrentCell() : Return False
                CancelEdit()
            End If
            Dim oldRow As UltraGridRow = ActiveRow
            If m_activeCell IsNot Nothing Then InvalidateCell(m_activeCell)
            m_activeCell = cell
            If cell IsNot Nothing Then m_activeRow = cell.Row : InvalidateCell(cell)
            m_anchor = cell
            SyncCurrentCell()
            RaiseEvent AfterCellActivate(Me, EventArgs.Empty)
            If ActiveRow IsNot Nothing AndAlso ActiveRow IsNot oldRow Then RaiseEvent AfterRowActivate(Me, EventArgs.Empty)
            Return True
        End Function

        ''' <summary>Moves the view's current cell to the active cell (when it can be shown).</summary>
        Friend Sub SyncCurrentCell()
            m_sync += 1
            Try
                Dim target As DataGridViewCell = Nothing
                Dim c As UltraGridCell = m_activeCell
                Dim vi As Integer = If(c Is Nothing, -1, ViewIndexOf(c.Column))
                If vi >= 0 AndAlso c.Row.Index + 1 < m_view.RowCount Then
                    Dim vr As Integer = c.Row.Index + 1
                    If m_view.Rows(vr).Visible AndAlso m_view.Columns(vi).Visible Then target = m_view(vi, vr)
                End If
                If m_view.CurrentCell IsNot target Then m_view.CurrentCell = target
            Catch ex As Exception
            Finally
                m_sync -= 1
            End Try
            SyncSelectionToView()
        End Sub

        Friend Sub SyncSelectionToView()
            m_sync += 1
            Try
                For Each vc As DataGridViewCell In m_view.SelectedCells.Cast(Of DataGridViewCell)().ToList()
                    Dim mc As UltraGridCell = CellAt(vc.RowIndex, vc.ColumnIndex)
                    If Not m_selected.Cells.Items.Contains(mc) Then vc.Selected = False
                Next
                For Each mc As UltraGridCell In m_selected.Cells.Items
                    Dim vr As Integer = mc.Row.Index + 1
                    Dim vi As Integer = ViewIndexOf(mc.Column)
                    If vr < m_view.RowCount AndAlso vi >= 0 Then
                        Dim vc As DataGridViewCell = m_view(vi, vr)
                        If Not vc.Selected Then vc.Selected = True
                    End If
                Next
            Catch ex As Exception
            Finally
                m_sync -= 1
            End Try
        End Sub

        ''' <summary>A cell's Selected set in code: the selection it would make goes through BeforeSelectChange.</summary>
        Friend Sub SetCellSelected(ByVal cell As UltraGridCell, ByVal value As Boolean)
            Dim cells As New List(Of UltraGridCell)(m_selected.Cells.Items)
            If value AndAlso Not cells.Contains(cell) Then cells.Add(cell)
            If Not value Then cells.Remove(cell)
            ChangeSelection(cells)
        End Sub

        ''' <summary>A selection change, by the user or in code: BeforeSelectChange may cancel it.</summary>
        Friend Function ChangeSelection(ByVal cells As List(Of UltraGridCell)) As Boolean
            If cells.Count = m_selected.Cells.Count AndAlso cells.All(Function(c) m_selected.Cells.Items.Contains(c)) Then Return True
            Dim proposal As New Selected(Nothing)
            proposal.Cells.Items.AddRange(cells)
            Dim e As New BeforeSelectChangeEventArgs(proposal)
            RaiseEvent BeforeSelectChange(Me, e)
            If Not e.Cancel Then
                m_selected.Cells.Items.Clear()
                m_selected.Cells.Items.AddRange(cells)
            End If
            SyncSelectionToView()
            If Not e.Cancel Then RaiseEvent AfterSelectChange(Me, New AfterSelectChangeEventArgs())
            Return Not e.Cancel
        End Function

        Private Sub View_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs)
            If m_sync > 0 Then Return
            If m_mouse = 0 Then
                ' The view moved its current cell by itself (first display, layout): put it back.
                SyncCurrentCell()
                Return
            End If
            If m_view.CurrentCell Is Nothing Then Return
            Dim cell As UltraGridCell = CellAt(m_view.CurrentCell.RowIndex, m_view.CurrentCell.ColumnIndex)
            If cell IsNot Nothing AndAlso cell IsNot m_activeCell Then
                If ActivateCell(cell, True) Then m_anchor = cell
            End If
        End Sub

        Private Sub View_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            If m_sync > 0 Then Return
            If m_mouse = 0 Then SyncSelectionToView() : Return
            m_selectionPending = True
        End Sub

        ''' <summary>Runs a mouse action of the view; the selection it made goes through BeforeSelectChange once, at its end.</summary>
        Private Sub MouseAction(ByVal action As Action)
            m_mouse += 1
            Try
                action()
            Finally
                m_mouse -= 1
            End Try
            If m_mouse = 0 AndAlso m_selectionPending Then
                m_selectionPending = False
                TakeViewSelection()
            End If
        End Sub

        Private Sub TakeViewSelection()
            Dim cells As New List(Of UltraGridCell)
            For Each vc As DataGridViewCell In m_view.SelectedCells
                Dim mc As UltraGridCell = CellAt(vc.RowIndex, vc.ColumnIndex)
                If mc IsNot Nothing Then cells.Add(mc)
            Next
            cells.Sort(Function(a, b) If(a.Row.Index <> b.Row.Index, a.Row.Index.CompareTo(b.Row.Index), a.Column.Header.VisiblePosition.CompareTo(b.Column.Header.VisiblePosition)))
            ChangeSelection(cells)
        End Sub

        Private Sub View_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            Dim cell As UltraGridCell = CellAt(e.RowIndex, e.ColumnIndex)
            If cell Is Nothing Then Return
            If cell IsNot m_activeCell AndAlso Not ActivateCell(cell, True) Then Return
            OnDoubleClickCell(New DoubleClickCellEventArgs(cell))
        End Sub

        ''' <summary>Raises DoubleClickCell (a double click on a cell comes here).</summary>
        Protected Overridable Sub OnDoubleClickCell(ByVal e As DoubleClickCellEventArgs)
            RaiseEvent DoubleClickCell(Me, e)
        End Sub

        ' ================= values and filtering =================

        ''' <summary>Converts a value to a column's type; empty gives DBNull.Value. Throws when it cannot.</summary>
        Friend Shared Function ConvertValue(ByVal value As Object, ByVal type As Type) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If type Is Nothing OrElse type Is GetType(Object) OrElse type.IsInstanceOfType(value) Then Return value
            If TypeOf value Is String Then
                Dim s As String = CStr(value).Trim()
                If s = "" Then Return DBNull.Value
                If type Is GetType(Decimal) Then
                    Dim d As Decimal
                    If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.CurrentCulture, d) Then Return d
                    Return Decimal.Parse(s, NumberStyles.Number, CultureInfo.InvariantCulture)
                End If
                Return Convert.ChangeType(s, type, CultureInfo.CurrentCulture)
            End If
            Return Convert.ChangeType(value, type, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Sets a cell's value: BeforeCellUpdate (Cancel keeps the old value), store, AfterCellUpdate; filter cells then refilter.</summary>
        Friend Function SetCellValue(ByVal cell As UltraGridCell, ByVal value As Object) As Boolean
            Dim newValue As Object
            If cell.Row.IsFilterRow Then
                newValue = If(value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = ""), DBNull.Value, value)
            Else
                newValue = ConvertValue(value, cell.Column.DataType)
            End If
            Dim be As New BeforeCellUpdateEventArgs(cell, newValue)
            RaiseEvent BeforeCellUpdate(Me, be)
            If be.Cancel Then InvalidateCell(cell) : Return False
            cell.Row.StoreValue(cell.Column, newValue)
            If m_editCell Is cell Then
                m_editOriginal = cell.Text
                m_edit.Text = m_editOriginal
            End If
            InvalidateCell(cell)
            RaiseEvent AfterCellUpdate(Me, New CellEventArgs(cell))
            If cell.Row.IsFilterRow Then
                ApplyFilters()
                RaiseEvent AfterRowFilterChanged(Me, New AfterRowFilterChangedEventArgs())
            End If
            Return True
        End Function

        Private Shared Function Matches(ByVal rowValue As Object, ByVal filter As Object, ByVal col As UltraGridColumn) As Boolean
            If rowValue Is Nothing OrElse TypeOf rowValue Is DBNull Then Return False
            If col.IsNumeric Then
                Try
                    Return Convert.ToDecimal(ConvertValue(filter, GetType(Decimal))) = Convert.ToDecimal(rowValue)
                Catch ex As Exception
                End Try
            End If
            Return FormatValue(rowValue).StartsWith(FormatValue(filter), StringComparison.CurrentCultureIgnoreCase)
        End Function

        ''' <summary>Marks the rows that fail the filter row's values as filtered out and hides them.</summary>
        Friend Sub ApplyFilters()
            Dim filters = m_rows.FilterRow.ActiveFilters()
            For Each r As UltraGridRow In m_rows.Items
                Dim out As Boolean = False
                For Each f In filters
                    If Not Matches(r.GetValue(f.Key), f.Value, f.Key) Then out = True : Exit For
                Next
                If r.m_filteredOut <> out Then
                    r.m_filteredOut = out
                    SyncRowVisibility(r)
                End If
            Next
            If m_activeCell IsNot Nothing Then SyncCurrentCell()
        End Sub

        Friend Sub ClearFilters()
            If m_editCell IsNot Nothing AndAlso m_editCell.Row.IsFilterRow Then CancelEdit()
            m_rows.FilterRow.ClearValues()
            ApplyFilters()
            If m_view.RowCount > 0 Then m_view.InvalidateRow(0)
        End Sub

        ' ================= edit mode =================

        Friend ReadOnly Property EditingCell As UltraGridCell
            Get
                Return m_editCell
            End Get
        End Property
        Friend ReadOnly Property EditText As String
            Get
                Return m_edit.Text
            End Get
        End Property

        Private Function EnterEditMode() As Boolean
            Dim cell As UltraGridCell = m_activeCell
            If cell Is Nothing Then Return False
            If m_editCell Is cell Then Return True
            If Not cell.CanEnterEditMode Then Return False
            If cell.Row.IsFilterRow AndAlso Not m_layout.FilterRowShown Then Return False
            If cell.Row.IsFilterRow = False AndAlso cell.Row.IsFilteredOut Then Return False
            SyncCurrentCell()
            m_editOriginal = cell.Text
            m_editCell = cell
            m_edit.Text = m_editOriginal
            m_edit.Font = m_view.Font
            m_edit.SelectionStart = 0
            m_edit.SelectionLength = m_edit.TextLength
            m_edit.Visible = True
            PositionEditBox()
            If ContainsFocus Then m_edit.Focus()
            RaiseEvent AfterEnterEditMode(Me, EventArgs.Empty)
            Return True
        End Function

        Private Sub PositionEditBox()
            If m_editCell Is Nothing OrElse m_edit Is Nothing Then Return
            Dim rect As Rectangle = Rectangle.Empty
            Try
                rect = m_view.GetCellDisplayRectangle(ViewIndexOf(m_editCell.Column), m_editCell.Row.Index + 1, False)
            Catch ex As Exception
            End Try
            If rect.Width <= 0 OrElse rect.Height <= 0 Then
                m_edit.Bounds = New Rectangle(-1000, -1000, 50, 20)
            Else
                m_edit.Bounds = New Rectangle(m_view.Left + rect.X, m_view.Top + rect.Y, rect.Width, rect.Height)
            End If
            m_edit.BringToFront()
        End Sub

        Private Sub LeaveEditUi()
            Dim hadFocus As Boolean = m_edit.Focused
            m_editCell = Nothing
            m_edit.Visible = False
            If hadFocus Then m_view.Focus()
            RaiseEvent AfterExitEditMode(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Leaves edit mode without changing the value.</summary>
        Friend Sub CancelEdit()
            If m_editCell Is Nothing Then Return
            Dim cell As UltraGridCell = m_editCell
            LeaveEditUi()
            InvalidateCell(cell)
        End Sub

        ''' <summary>
        ''' Ends the edit and stores the text: empty gives DBNull.Value, otherwise it is parsed as the
        ''' column's type and checked against the numeric editor's MinValue / MaxValue. A text that
        ''' does not parse or is out of range is refused: the cell stays in edit mode, result False.
        ''' </summary>
        Friend Function CommitEdit() As Boolean
            If m_editCell Is Nothing OrElse m_committing Then Return True
            m_committing = True
            Try
                Dim cell As UltraGridCell = m_editCell
                Dim text As String = m_edit.Text
                If text = m_editOriginal Then LeaveEditUi() : InvalidateCell(cell) : Return True
                Dim newValue As Object
                If text.Trim() = "" Then
                    newValue = DBNull.Value
                ElseIf cell.Row.IsFilterRow Then
                    newValue = text
                Else
                    Try
                        newValue = ConvertValue(text, cell.Column.DataType)
                    Catch ex As Exception
                        ' No CellDataError event is raised here for text that does not convert or
                        ' is out of range; the edit just stays open with a False result, whereas
                        ' the real grid raises CellDataError in that case.
                        Return False
                    End Try
                    Dim ne As UltraNumericEditor = TryCast(cell.EditorComponent, UltraNumericEditor)
                    If ne IsNot Nothing Then
                        Try
                            If Not ne.InRange(Convert.ToDecimal(newValue)) Then Return False
                        Catch ex As Exception
                            Return False
                        End Try
                    End If
                End If
                LeaveEditUi()
                SetCellValue(cell, newValue)
                Return True
            Finally
                m_committing = False
            End Try
        End Function

        ''' <summary>Whether typing ch at the edit box's selection keeps a masked (numeric) edit text valid.</summary>
        Private Function MaskAccepts(ByVal ne As UltraNumericEditor, ByVal ch As Char) As Boolean
            Dim intDigits, fracDigits As Integer, allowMinus As Boolean
            ne.MaskDigits(intDigits, fracDigits, allowMinus)
            Dim sep As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Dim s As Integer = m_edit.SelectionStart, l As Integer = m_edit.SelectionLength
            Dim candidate As String = m_edit.Text.Remove(s, Math.Min(l, m_edit.TextLength - s)).Insert(s, ch.ToString())
            If ch = "."c Then candidate = candidate.Replace(".", sep)
            Dim pattern As String = "^" & If(allowMinus, "-?", "") & If(intDigits < 0, "\d*", "\d{0," & intDigits & "}")
            If fracDigits <> 0 Then pattern &= "(" & System.Text.RegularExpressions.Regex.Escape(sep) & If(fracDigits < 0, "\d*", "\d{0," & fracDigits & "}") & ")?"
            Return System.Text.RegularExpressions.Regex.IsMatch(candidate, pattern & "$")
        End Function

        ' ================= actions =================

        ''' <summary>Rows that can be navigated, top to bottom: the filter row when shown, then rows neither hidden nor filtered out.</summary>
        Friend Function NavigationRows() As List(Of UltraGridRow)
            Dim list As New List(Of UltraGridRow)
            If m_layout.FilterRowShown AndAlso m_layout.Bands(0).Columns.Count > 0 Then list.Add(m_rows.FilterRow)
            list.AddRange(m_rows.Items.Where(Function(r) Not r.Hidden AndAlso Not r.IsFilteredOut))
            Return list
        End Function
        Private Function NavigationColumns() As List(Of UltraGridColumn)
            Return m_layout.Bands(0).OrderedColumns().Where(Function(c) Not c.Hidden).ToList()
        End Function
        Private Shared Function CanActivate(ByVal r As UltraGridRow, ByVal c As UltraGridColumn) As Boolean
            Return r.IsFilterRow OrElse c.CellActivation <> Activation.Disabled
        End Function

        Private Function StepCell(ByVal direction As Integer) As UltraGridCell
            Dim rows = NavigationRows(), cols = NavigationColumns()
            If rows.Count = 0 OrElse cols.Count = 0 Then Return Nothing
            Dim ri As Integer, ci As Integer
            If m_activeCell Is Nothing Then
                ri = 0 : ci = If(direction > 0, -1, cols.Count)
            Else
                ri = rows.IndexOf(m_activeCell.Row) : ci = cols.IndexOf(m_activeCell.Column)
                If ri < 0 OrElse ci < 0 Then Return Nothing
            End If
            Do
                ci += direction
                If ci >= cols.Count Then ci = 0 : ri += 1
                If ci < 0 Then ci = cols.Count - 1 : ri -= 1
                If ri < 0 OrElse ri >= rows.Count Then Return Nothing
                If CanActivate(rows(ri), cols(ci)) Then Return rows(ri).Cells(cols(ci))
            Loop
        End Function

        Private Function VerticalCell(ByVal direction As Integer, ByVal pageSize As Integer) As UltraGridCell
            If m_activeCell Is Nothing Then Return Nothing
            Dim rows = NavigationRows()
            Dim ri As Integer = rows.IndexOf(m_activeCell.Row)
            If ri < 0 Then Return Nothing
            Dim col As UltraGridColumn = m_activeCell.Column
            Dim target As Integer = ri + direction * pageSize
            If pageSize > 1 Then target = Math.Max(0, Math.Min(rows.Count - 1, target))
            Dim i As Integer = target
            While i >= 0 AndAlso i < rows.Count
                If i <> ri AndAlso CanActivate(rows(i), col) Then Return rows(i).Cells(col)
                i += direction
            End While
            Return Nothing
        End Function

        Private Function RowEdgeCell(ByVal row As UltraGridRow, ByVal first As Boolean) As UltraGridCell
            If row Is Nothing Then Return Nothing
            Dim cols = NavigationColumns()
            If Not first Then cols.Reverse()
            For Each c As UltraGridColumn In cols
                If CanActivate(row, c) Then Return row.Cells(c)
            Next
            Return Nothing
        End Function

        Private Function PageRows() As Integer
            Return Math.Max(1, m_view.DisplayedRowCount(False) - 1)
        End Function

        ''' <summary>The cell an action would move to (Nothing when it has none).</summary>
        Private Function TargetOf(ByVal action As UltraGridAction) As UltraGridCell
            Dim rows As List(Of UltraGridRow)
            Select Case action
                Case UltraGridAction.NextCell, UltraGridAction.NextCellByTab
                    Return StepCell(1)
                Case UltraGridAction.PrevCell, UltraGridAction.PrevCellByTab
                    Return StepCell(-1)
                Case UltraGridAction.BelowCell
                    Return If(VerticalCell(1, 1), StepCell(1))
                Case UltraGridAction.AboveCell
                    Return VerticalCell(-1, 1)
                Case UltraGridAction.PageDownCell
                    Return VerticalCell(1, PageRows())
                Case UltraGridAction.PageUpCell
                    Return VerticalCell(-1, PageRows())
                Case UltraGridAction.FirstCellInRow
                    Return RowEdgeCell(ActiveRow, True)
                Case UltraGridAction.LastCellInRow
                    Return RowEdgeCell(ActiveRow, False)
                Case UltraGridAction.FirstCellInGrid
                    rows = NavigationRows().Where(Function(r) Not r.IsFilterRow).ToList()
                    Return If(rows.Count = 0, Nothing, RowEdgeCell(rows(0), True))
                Case UltraGridAction.LastCellInGrid
                    rows = NavigationRows().Where(Function(r) Not r.IsFilterRow).ToList()
                    Return If(rows.Count = 0, Nothing, RowEdgeCell(rows(rows.Count - 1), False))
            End Select
            Return Nothing
        End Function

        Public Function PerformAction(ByVal actionCode As UltraGridAction) As Boolean
            Return PerformAction(actionCode, False, False)
        End Function

        ''' <summary>Simulates a user action. Moves end the current edit first (and fail when it cannot be committed).</summary>
        Public Function PerformAction(ByVal actionCode As UltraGridAction, ByVal shift As Boolean, ByVal control As Boolean) As Boolean
            ' The control argument is never read here, while in the real grid it makes the action
            ' behave as if Ctrl were held.
            Select Case actionCode
                Case UltraGridAction.EnterEditMode
                    Return EnterEditMode()
            End Select
            If m_editCell IsNot Nothing AndAlso Not CommitEdit() Then Return False
            Dim target As UltraGridCell = TargetOf(actionCode)
            If target Is Nothing Then Return False
            Return MoveTo(target, shift)
        End Function

        ''' <summary>Activates a cell as keyboard navigation does: the selection becomes that cell, or with shift the range from the anchor.</summary>
        Private Function MoveTo(ByVal target As UltraGridCell, ByVal extend As Boolean) As Boolean
            Dim anchor As UltraGridCell = If(m_anchor, m_activeCell)
            If Not ActivateCell(target, True) Then Return False
            ScrollColumnIntoView(target.Column)
            If extend AndAlso anchor IsNot Nothing AndAlso Not anchor.Row.IsFilterRow AndAlso Not target.Row.IsFilterRow Then
                Dim rows = NavigationRows(), cols = NavigationColumns()
                Dim r1 As Integer = rows.IndexOf(anchor.Row), r2 As Integer = rows.IndexOf(target.Row)
                Dim c1 As Integer = cols.IndexOf(anchor.Column), c2 As Integer = cols.IndexOf(target.Column)
                Dim cells As New List(Of UltraGridCell)
                If r1 >= 0 AndAlso c1 >= 0 Then
                    For ri As Integer = Math.Min(r1, r2) To Math.Max(r1, r2)
                        For ci As Integer = Math.Min(c1, c2) To Math.Max(c1, c2)
                            cells.Add(rows(ri).Cells(cols(ci)))
                        Next
                    Next
                End If
                m_anchor = anchor
                ChangeSelection(cells)
            Else
                m_anchor = target
                ChangeSelection(New List(Of UltraGridCell) From {target})
            End If
            Return True
        End Function

        ' ================= keys =================

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Return True
        End Function

        ''' <summary>Raises KeyDown, then, unless Handled / SuppressKeyPress, performs the grid's own action for the key.</summary>
        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.Handled OrElse e.SuppressKeyPress Then Return
            If m_editCell IsNot Nothing Then
                If EditKey(e) Then e.Handled = True
            ElseIf NavigationKey(e) Then
                e.Handled = True
            End If
        End Sub

        ''' <summary>Raises KeyPress, then, unless Handled, types the character: into the cell being edited, or starting an edit of the active cell.</summary>
        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If e.Handled OrElse Char.IsControl(e.KeyChar) Then Return
            If m_editCell Is Nothing Then
                ' Typing starts an edit by itself only in the filter row; a data cell is put in
                ' edit mode by the program (PerformAction), so empty cells stay uneditable.
                If m_activeCell Is Nothing OrElse Not m_activeCell.Row.IsFilterRow OrElse Not m_activeCell.CanEnterEditMode OrElse Not EnterEditMode() Then Return
                m_edit.SelectionStart = 0
                m_edit.SelectionLength = m_edit.TextLength
            End If
            Dim ne As UltraNumericEditor = TryCast(m_editCell.EditorComponent, UltraNumericEditor)
            If ne IsNot Nothing AndAlso Not m_editCell.Row.IsFilterRow AndAlso Not MaskAccepts(ne, e.KeyChar) Then e.Handled = True : Return
            EmbeddableEditorBase.ReplaceSelection(m_edit, e.KeyChar.ToString())
            e.Handled = True
        End Sub

        Private Function NavigationKey(ByVal e As KeyEventArgs) As Boolean
            Dim action As UltraGridAction
            Select Case e.KeyCode
                Case Keys.F2
                    Return EnterEditMode()
                Case Keys.Up : action = UltraGridAction.AboveCell
                Case Keys.Down : action = UltraGridAction.BelowCell
                Case Keys.Left : action = UltraGridAction.PrevCell
                Case Keys.Right : action = UltraGridAction.NextCell
                Case Keys.Tab : action = If(e.Shift, UltraGridAction.PrevCellByTab, UltraGridAction.NextCellByTab)
                Case Keys.PageDown : action = UltraGridAction.PageDownCell
                Case Keys.PageUp : action = UltraGridAction.PageUpCell
                Case Keys.Home : action = If(e.Control, UltraGridAction.FirstCellInGrid, UltraGridAction.FirstCellInRow)
                Case Keys.End : action = If(e.Control, UltraGridAction.LastCellInGrid, UltraGridAction.LastCellInRow)
                Case Else
                    Return False
            End Select
            Dim target As UltraGridCell = TargetOf(action)
            If target IsNot Nothing Then MoveTo(target, e.Shift AndAlso e.KeyCode <> Keys.Tab)
            Return True
        End Function

        Private Function EditKey(ByVal e As KeyEventArgs) As Boolean
            Dim b As TextBox = m_edit
            Dim s As Integer = b.SelectionStart, l As Integer = b.SelectionLength, n As Integer = b.TextLength
            Select Case e.KeyCode
                Case Keys.Enter
                    CommitEdit()
                Case Keys.Escape
                    CancelEdit()
                Case Keys.F2
                Case Keys.Up, Keys.Down, Keys.Tab, Keys.PageUp, Keys.PageDown
                    If CommitEdit() Then NavigationKey(e)
                Case Keys.Left
                    If e.Shift Then
                        If s > 0 Then b.SelectionStart = s - 1 : b.SelectionLength = l + 1
                    Else
                        b.SelectionStart = If(l > 0, s, Math.Max(0, s - 1)) : b.SelectionLength = 0
                    End If
                Case Keys.Right
                    If e.Shift Then
                        If s + l < n Then b.SelectionLength = l + 1
                    Else
                        b.SelectionStart = If(l > 0, s + l, Math.Min(n, s + 1)) : b.SelectionLength = 0
                    End If
                Case Keys.Home
                    b.SelectionStart = 0 : b.SelectionLength = If(e.Shift, s + l, 0)
                Case Keys.End
                    If e.Shift Then b.SelectionLength = n - s Else b.SelectionStart = n : b.SelectionLength = 0
                Case Keys.Back
                    If l = 0 AndAlso s > 0 Then b.SelectionStart = s - 1 : b.SelectionLength = 1
                    EmbeddableEditorBase.ReplaceSelection(b, "")
                Case Keys.Delete
                    If l = 0 AndAlso s < n Then b.SelectionLength = 1
                    EmbeddableEditorBase.ReplaceSelection(b, "")
                Case Keys.A
                    If Not e.Control Then Return False
                    b.SelectionStart = 0 : b.SelectionLength = n
                Case Keys.C, Keys.X, Keys.V
                    If Not e.Control Then Return False
                    Try
                        If e.KeyCode = Keys.V Then
                            EmbeddableEditorBase.ReplaceSelection(b, Clipboard.GetText())
                        ElseIf l > 0 Then
                            Clipboard.SetText(b.SelectedText)
                            If e.KeyCode = Keys.X Then EmbeddableEditorBase.ReplaceSelection(b, "")
                        End If
                    Catch ex As Exception
                    End Try
                Case Else
                    Return False
            End Select
            Return True
        End Function

        ' Keys reaching the view or the edit box come here, so they take the same path.
        Friend Sub KeyDownFromChild(ByVal e As KeyEventArgs)
            OnKeyDown(e)
        End Sub
        Friend Sub KeyPressFromChild(ByVal e As KeyPressEventArgs)
            OnKeyPress(e)
        End Sub
        Friend Sub KeyUpFromChild(ByVal e As KeyEventArgs)
            OnKeyUp(e)
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            If m_editCell IsNot Nothing Then m_edit.Focus() Else m_view.Focus()
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            If m_editCell IsNot Nothing AndAlso Not m_committing AndAlso Not CommitEdit() Then CancelEdit()
            MyBase.OnLeave(e)
        End Sub

        Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
            MyBase.OnEnabledChanged(e)
            m_view.Enabled = Enabled
        End Sub

        ' ================= column moves and chooser =================

        ''' <summary>
        ''' A column header dragged by the user to a new visible position: BeforeColPosChanged (Moved,
        ''' the header copy carrying the new position; Cancel puts the column back), the move, then
        ''' AfterColPosChanged. Returns False when cancelled.
        ''' </summary>
        Public Function DragColumnHeader(ByVal column As UltraGridColumn, ByVal newVisiblePosition As Integer) As Boolean
            Dim band As UltraGridBand = column.Band
            newVisiblePosition = Math.Max(0, Math.Min(newVisiblePosition, band.Columns.Count - 1))
            Dim be As New BeforeColPosChangedEventArgs(PosChanged.Moved, {New ColumnHeader(column, newVisiblePosition)})
            RaiseEvent BeforeColPosChanged(Me, be)
            If be.Cancel Then
                SyncColumnsToView()
                Return False
            End If
            band.MoveColumn(column, newVisiblePosition)
            SyncColumnsToView()
            RaiseEvent AfterColPosChanged(Me, New AfterColPosChangedEventArgs())
            Return True
        End Function

        ''' <summary>
        ''' What the column chooser button does: BeforeColumnChooserDisplayed, then (unless cancelled)
        ''' the chooser dialog, shown modeless and returned (Nothing when cancelled).
        ''' </summary>
        Public Function ShowColumnChooser() As ColumnChooserDialog
            If m_editCell IsNot Nothing AndAlso Not CommitEdit() Then CancelEdit()
            Dim dlg As New ColumnChooserDialog()
            Dim e As New BeforeColumnChooserDisplayedEventArgs(dlg)
            RaiseEvent BeforeColumnChooserDisplayed(Me, e)
            If e.Cancel Then dlg.Dispose() : Return Nothing
            dlg.ColumnChooserControl.SourceGrid = Me
            If IsHandleCreated Then dlg.Location = PointToScreen(New Point(0, 0))
            Dim owner As Form = FindForm()
            If owner IsNot Nothing AndAlso owner.Visible Then dlg.Show(owner) Else dlg.Show()
            Return dlg
        End Function

        ' ================= inner controls =================

        ''' <summary>The DataGridView showing the grid. It keeps no key handling of its own: keys go to the UltraGrid.</summary>
        Private Class GridView
            Inherits DataGridView
            Private ReadOnly m_owner As UltraGrid
            Public Sub New(ByVal owner As UltraGrid)
                m_owner = owner
                Dock = DockStyle.Fill
                VirtualMode = True
                AllowUserToAddRows = False
                AllowUserToDeleteRows = False
                AllowUserToResizeRows = False
                Me.ReadOnly = True
                EditMode = DataGridViewEditMode.EditProgrammatically
                SelectionMode = DataGridViewSelectionMode.CellSelect
                MultiSelect = True
                RowHeadersWidth = 24
                RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
                BackgroundColor = SystemColors.Window
                StandardTab = False
                ShowCellToolTips = False
            End Sub
            Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
                Return True
            End Function
            Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
                Return False
            End Function
            Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
                m_owner.KeyDownFromChild(e)
                e.Handled = True
            End Sub
            Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
                m_owner.KeyPressFromChild(e)
                e.Handled = True
            End Sub
            Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
                m_owner.KeyUpFromChild(e)
                e.Handled = True
            End Sub
            ' Current-cell and selection changes of the view are taken as the user's only while
            ' the mouse acts on it.
            Private m_dragFrom As Integer = -1
            Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
                m_dragFrom = -1
                If IsMono AndAlso e.Button = MouseButtons.Left AndAlso AllowUserToOrderColumns Then
                    Dim ht As HitTestInfo = HitTest(e.X, e.Y)
                    If ht.Type = DataGridViewHitTestType.ColumnHeader Then m_dragFrom = ht.ColumnIndex
                End If
                m_owner.MouseAction(Sub() MyBase.OnMouseDown(e))
            End Sub
            Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
                m_owner.MouseAction(Sub() MyBase.OnMouseMove(e))
            End Sub
            Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
                m_owner.MouseAction(Sub() MyBase.OnMouseUp(e))
                ' Mono's DataGridView has no header drag of its own: a header dropped on another
                ' column's header or cells moves it there.
                Dim from As Integer = m_dragFrom
                m_dragFrom = -1
                If from < 0 Then Return
                Dim ht As HitTestInfo = HitTest(e.X, e.Y)
                If ht.ColumnIndex < 0 OrElse ht.ColumnIndex = from Then Return
                Dim moving As UltraGridColumn = m_owner.ModelColumnAt(from), target As UltraGridColumn = m_owner.ModelColumnAt(ht.ColumnIndex)
                If moving IsNot Nothing AndAlso target IsNot Nothing Then m_owner.DragColumnHeader(moving, target.Header.VisiblePosition)
            End Sub
            Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
                MyBase.OnVisibleChanged(e)
                If Visible Then m_owner.SyncCurrentCell()
            End Sub
            ' Mono's DataGridView moves its current cell to the first row when it binds (on handle
            ' creation and binding-context changes), which fails while that row, the filter row,
            ' is hidden; the grid sets its own current cell, so that move is not needed.
            Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
                Try
                    MyBase.OnHandleCreated(e)
                Catch ex As ArgumentOutOfRangeException
                End Try
                m_owner.SyncCurrentCell()
            End Sub
            Protected Overrides Sub OnBindingContextChanged(ByVal e As EventArgs)
                Try
                    MyBase.OnBindingContextChanged(e)
                Catch ex As ArgumentOutOfRangeException
                End Try
            End Sub
        End Class

        ''' <summary>The text box over a cell in edit mode. Its keys go to the UltraGrid, which edits the text itself.</summary>
        Private Class EditBox
            Inherits TextBox
            Private ReadOnly m_owner As UltraGrid
            Public Sub New(ByVal owner As UltraGrid)
                m_owner = owner
                Visible = False
                BorderStyle = BorderStyle.None
                Multiline = True
                WordWrap = False
                TabStop = False
            End Sub
            Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
                Return True
            End Function
            Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
                Return False
            End Function
            Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
                Return False
            End Function
            Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
                m_owner.KeyDownFromChild(e)
                e.Handled = True
            End Sub
            Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
                m_owner.KeyPressFromChild(e)
                e.Handled = True
            End Sub
            Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
                m_owner.KeyUpFromChild(e)
                e.Handled = True
            End Sub
        End Class

    End Class

End Namespace
