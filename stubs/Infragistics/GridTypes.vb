' Stand-in for the Infragistics WinForms controls used by PriceUpdate: the UltraWinGrid enums, event
' arguments and the column chooser dialog. Written from PriceUpdate's calls and the public API
' documentation only.
Imports Infragistics.Win

Namespace Infragistics.Win.UltraWinGrid

    ''' <summary>
    ''' Only the actions this stub's PerformAction and key handling use; the library's enumeration
    ''' has many more, such as ExitEditMode, which has no member here.
    ''' </summary>
    Public Enum UltraGridAction
        AboveCell = 0
        BelowCell
        EnterEditMode
        FirstCellInGrid
        FirstCellInRow
        LastCellInGrid
        LastCellInRow
        NextCell
        NextCellByTab
        PageDownCell
        PageUpCell
        PrevCell
        PrevCellByTab
    End Enum

    ''' <summary>
    ''' Two members only; the library's Activation also has ActivateOnly and NoEdit, so a cell that
    ''' can be activated but not edited cannot be expressed with this stub.
    ''' </summary>
    Public Enum Activation
        AllowEdit = 0
        Disabled
    End Enum
    Public Enum ExcludeFromColumnChooser
        [Default] = 0
        [True]
    End Enum
    Public Enum FixedHeaderIndicator
        [Default] = 0
        Button
    End Enum
    Public Enum PosChanged
        Moved = 0
    End Enum
    Public Enum ColumnDisplayOrder
        [Default] = 0
        Alphabetical
        SameAsGrid
    End Enum
    Public Enum Scrollbars
        [Default] = 0
        Vertical
        Both
    End Enum
    Public Enum ScrollStyle
        [Default] = 0
        Immediate
    End Enum
    Public Enum ScrollBounds
        [Default] = 0
        ScrollToLastItem
        ScrollToFill
    End Enum
    Public Enum EmptyRowStyle
        [Default] = 0
        AlignWithDataRows
    End Enum
    ''' <summary>
    ''' The library's AutoFitStyle also has ResizeAllColumns, which is absent here.
    ''' </summary>
    Public Enum AutoFitStyle
        None = 0
        ExtendLastColumn
    End Enum
    Public Enum ColumnAutoSizeMode
        [Default] = 0
        AllRowsInBand
    End Enum
    Public Enum PerformAutoSizeType
        None = 0
        VisibleRows
    End Enum
    Public Enum CellClickAction
        [Default] = 0
        CellSelect
    End Enum
    Public Enum HeaderClickAction
        [Default] = 0
        SortMulti
    End Enum
    Public Enum ViewStyle
        MultiBand = 0
        SingleBand
    End Enum
    ''' <summary>
    ''' The library's ViewStyleBand also has Horizontal, which is absent here.
    ''' </summary>
    Public Enum ViewStyleBand
        Vertical = 0
        OutlookGroupBy
    End Enum
    Public Enum FilterUIType
        [Default] = 0
        FilterRow
    End Enum
    Public Enum AllowColMoving
        [Default] = 0
        NotAllowed
    End Enum
    Public Enum AllowColSwapping
        [Default] = 0
    End Enum
    Public Enum RowSelectorHeaderStyle
        [Default] = 0
        ColumnChooserButton
        ColumnChooserButtonFixedSize
    End Enum
    Public Enum SelectType
        [Default] = 0
        [Single]
        Extended
    End Enum
    Public Enum MultiCellSelectionMode
        [Default] = 0
        Standard
    End Enum
    Public Enum ColumnSizingArea
        [Default] = 0
        EntireColumn
    End Enum

    ''' <summary>Arguments of AfterCellUpdate and the other single-cell events.</summary>
    Public Class CellEventArgs
        Inherits EventArgs
        Public Sub New(ByVal cell As UltraGridCell)
            Me.Cell = cell
        End Sub
        Public ReadOnly Property Cell As UltraGridCell
    End Class

    Public Class BeforeCellUpdateEventArgs
        Inherits System.ComponentModel.CancelEventArgs
        Public Sub New(ByVal cell As UltraGridCell, ByVal newValue As Object)
            Me.Cell = cell
            Me.NewValue = newValue
        End Sub
        Public ReadOnly Property Cell As UltraGridCell
        Public ReadOnly Property NewValue As Object
    End Class

    Public Class DoubleClickCellEventArgs
        Inherits CellEventArgs
        Public Sub New(ByVal cell As UltraGridCell)
            MyBase.New(cell)
        End Sub
    End Class

    Public Class BeforeColPosChangedEventArgs
        Inherits System.ComponentModel.CancelEventArgs
        Public Sub New(ByVal posChanged As PosChanged, ByVal headers As ColumnHeader())
            Me.PosChanged = posChanged
            Me.ColumnHeaders = headers
        End Sub
        Public ReadOnly Property PosChanged As PosChanged
        ''' <summary>The headers being moved, carrying their new VisiblePosition.</summary>
        Public ReadOnly Property ColumnHeaders As ColumnHeader()
    End Class

    Public Class AfterColPosChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class AfterRowFilterChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class BeforeSelectChangeEventArgs
        Inherits System.ComponentModel.CancelEventArgs
        Public Sub New(ByVal newSelections As Selected)
            Me.NewSelections = newSelections
        End Sub
        ''' <summary>The selection as it will be if the change is not cancelled.</summary>
        Public ReadOnly Property NewSelections As Selected
    End Class

    Public Class AfterSelectChangeEventArgs
        Inherits EventArgs
    End Class

    Public Class BeforeColumnChooserDisplayedEventArgs
        Inherits System.ComponentModel.CancelEventArgs
        Public Sub New(ByVal dialog As ColumnChooserDialog)
            Me.Dialog = dialog
        End Sub
        Public ReadOnly Property Dialog As ColumnChooserDialog
    End Class

    ''' <summary>The column list of the column chooser dialog: one check box per column, checked when shown.</summary>
    Public Class UltraGridColumnChooser
        Inherits CheckedListBox
        Private m_grid As UltraGrid
        Private m_filling As Boolean

        Public Sub New()
            CheckOnClick = True
            IntegralHeight = False
        End Sub
        Public Property ColumnDisplayOrder As ColumnDisplayOrder = ColumnDisplayOrder.Alphabetical
        Public Property SourceGrid As UltraGrid
            Get
                Return m_grid
            End Get
            Set(value As UltraGrid)
                m_grid = value
                Fill()
            End Set
        End Property

        ''' <summary>The columns listed, in list order.</summary>
        Public Function ListedColumns() As List(Of UltraGridColumn)
            Dim list As New List(Of UltraGridColumn)
            For Each o As Object In Items
                list.Add(CType(o, ChooserItem).Column)
            Next
            Return list
        End Function

        ''' <summary>Checks or unchecks a listed column by key, as the user's click does.</summary>
        Public Sub SetColumnChecked(ByVal key As String, ByVal visible As Boolean)
            For i As Integer = 0 To Items.Count - 1
                If CType(Items(i), ChooserItem).Column.Key = key Then SetItemChecked(i, visible)
            Next
        End Sub

        Friend Sub Fill()
            m_filling = True
            Items.Clear()
            If m_grid IsNot Nothing AndAlso m_grid.DisplayLayout.Bands.Count > 0 Then
                Dim cols As New List(Of UltraGridColumn)
                For Each c As UltraGridColumn In m_grid.DisplayLayout.Bands(0).Columns
                    If c.ExcludeFromColumnChooser <> ExcludeFromColumnChooser.True Then cols.Add(c)
                Next
                If ColumnDisplayOrder = ColumnDisplayOrder.SameAsGrid Then
                    cols.Sort(Function(a, b) a.Header.VisiblePosition.CompareTo(b.Header.VisiblePosition))
                Else
                    cols.Sort(Function(a, b) String.Compare(a.Header.Caption, b.Header.Caption, StringComparison.CurrentCultureIgnoreCase))
                End If
                For Each c As UltraGridColumn In cols
                    Items.Add(New ChooserItem(c), Not c.Hidden)
                Next
            End If
            m_filling = False
        End Sub

        Protected Overrides Sub OnItemCheck(ByVal ice As ItemCheckEventArgs)
            MyBase.OnItemCheck(ice)
            If m_filling Then Return
            CType(Items(ice.Index), ChooserItem).Column.Hidden = (ice.NewValue <> CheckState.Checked)
        End Sub

        Private Class ChooserItem
            Public ReadOnly Column As UltraGridColumn
            Public Sub New(ByVal c As UltraGridColumn)
                Column = c
            End Sub
            Public Overrides Function ToString() As String
                Return Column.Header.Caption
            End Function
        End Class
    End Class

    ''' <summary>The column chooser window: a checked list of the grid's columns.</summary>
    Public Class ColumnChooserDialog
        Inherits Form
        Private ReadOnly m_chooser As New UltraGridColumnChooser With {.Dock = DockStyle.Fill}

        Public Sub New()
            Text = "Column Chooser"
            FormBorderStyle = FormBorderStyle.SizableToolWindow
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            Size = New Size(200, 300)
            Controls.Add(m_chooser)
        End Sub
        Public ReadOnly Property ColumnChooserControl As UltraGridColumnChooser
            Get
                Return m_chooser
            End Get
        End Property
    End Class

End Namespace
