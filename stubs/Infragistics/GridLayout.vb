' Stand-in for the Infragistics WinForms controls used by PriceUpdate: the grid's layout objects
' (DisplayLayout, overrides, bands, columns, headers, layout XML). Written from PriceUpdate's calls and
' the public API documentation only. Settings nothing reads back are simply stored.
Imports System.Xml
Imports Infragistics.Win

Namespace Infragistics.Win.UltraWinGrid

    Public Class GroupByBox
        Public Property Appearance As New Appearance()
        Public Property BandLabelAppearance As New Appearance()
        Public Property PromptAppearance As New Appearance()
        Public Property BorderStyle As UIElementBorderStyle
    End Class

    Public Class EmptyRowSettings
        Public Property ShowEmptyRows As Boolean
        Public Property Style As EmptyRowStyle
    End Class

    Public Class DragDropIndicatorSettings
        Public Property Color As Color
    End Class

    ''' <summary>Settings that apply to a band (or, on the layout, to every band unless the band sets them).</summary>
    Public Class UltraGridOverride
        Private m_owner As UltraGridLayout
        Private m_allowRowFiltering As DefaultableBoolean
        Private m_filterUIType As FilterUIType
        Private m_rowSelectors As DefaultableBoolean
        Private m_rowSelectorHeaderStyle As RowSelectorHeaderStyle
        Private m_allowColMoving As AllowColMoving

        Friend Sub New(ByVal owner As UltraGridLayout)
            m_owner = owner
        End Sub

        Private Sub Changed()
            If m_owner IsNot Nothing Then m_owner.OnViewSettingChanged()
        End Sub

        Public Property AllowRowFiltering As DefaultableBoolean
            Get
                Return m_allowRowFiltering
            End Get
            Set(value As DefaultableBoolean)
                m_allowRowFiltering = value : Changed()
            End Set
        End Property
        Public Property FilterUIType As FilterUIType
            Get
                Return m_filterUIType
            End Get
            Set(value As FilterUIType)
                m_filterUIType = value : Changed()
            End Set
        End Property
        Public Property RowSelectors As DefaultableBoolean
            Get
                Return m_rowSelectors
            End Get
            Set(value As DefaultableBoolean)
                m_rowSelectors = value : Changed()
            End Set
        End Property
        Public Property RowSelectorHeaderStyle As RowSelectorHeaderStyle
            Get
                Return m_rowSelectorHeaderStyle
            End Get
            Set(value As RowSelectorHeaderStyle)
                m_rowSelectorHeaderStyle = value : Changed()
            End Set
        End Property
        Public Property AllowColMoving As AllowColMoving
            Get
                Return m_allowColMoving
            End Get
            Set(value As AllowColMoving)
                m_allowColMoving = value : Changed()
            End Set
        End Property

        Public Property ActiveCellAppearance As New Appearance()
        Public Property ActiveRowAppearance As New Appearance()
        Public Property CardAreaAppearance As New Appearance()
        Public Property CellAppearance As New Appearance()
        Public Property GroupByRowAppearance As New Appearance()
        Public Property HeaderAppearance As New Appearance()
        Public Property RowAppearance As New Appearance()
        Public Property TemplateAddRowAppearance As New Appearance()
        Public Property HotTrackRowAppearance As New Appearance()
        Public Property SelectedRowAppearance As New Appearance()
        Public Property FilterCellAppearance As New Appearance()
        Public Property RowSelectorAppearance As New Appearance()
        Public Property RowSelectorHeaderAppearance As New Appearance()
        Public Property FilterRowSelectorAppearance As New Appearance()
        Public Property DragDropIndicatorSettings As New DragDropIndicatorSettings()

        Public Property BorderStyleCell As UIElementBorderStyle
        Public Property BorderStyleRow As UIElementBorderStyle
        Public Property BorderStyleHeader As UIElementBorderStyle
        Public Property CellClickAction As CellClickAction
        Public Property CellPadding As Integer = -1
        Public Property HeaderClickAction As HeaderClickAction
        Public Property HeaderStyle As HeaderStyle
        Public Property WrapHeaderText As DefaultableBoolean
        Public Property ColumnAutoSizeMode As ColumnAutoSizeMode
        Public Property DefaultRowHeight As Integer = -1
        Public Property AllowDelete As DefaultableBoolean
        Public Property AllowColSwapping As AllowColSwapping
        Public Property AllowGroupBy As DefaultableBoolean
        Public Property SelectTypeRow As SelectType
        Public Property SelectTypeCol As SelectType
        Public Property SelectTypeCell As SelectType
        Public Property MultiCellSelectionMode As MultiCellSelectionMode
        Public Property ColumnSizingArea As ColumnSizingArea
        Public Property FixedCellSeparatorColor As Color
    End Class

    ''' <summary>The scroll region of columns (only one is used).</summary>
    Public Class ColScrollRegion
        Private ReadOnly m_grid As UltraGrid
        Friend Sub New(ByVal grid As UltraGrid)
            m_grid = grid
        End Sub
        ''' <summary>Scrolls horizontally so the column is shown.</summary>
        Public Sub ScrollColIntoView(ByVal column As UltraGridColumn)
            m_grid.ScrollColumnIntoView(column)
        End Sub
    End Class

    ''' <summary>The grid's DisplayLayout: layout-wide settings, the bands and the layout XML.</summary>
    Public Class UltraGridLayout
        Private ReadOnly m_grid As UltraGrid
        Private m_override As UltraGridOverride
        Private ReadOnly m_bands As BandsCollection

        Friend Sub New(ByVal grid As UltraGrid)
            m_grid = grid
            m_bands = New BandsCollection(Me)
            ResetSettings()
        End Sub

        Friend ReadOnly Property Grid As UltraGrid
            Get
                Return m_grid
            End Get
        End Property

        Private Sub ResetSettings()
            m_override = New UltraGridOverride(Me)
            Appearance = New Appearance()
            GroupByBox = New GroupByBox()
            EmptyRowSettings = New EmptyRowSettings()
            BorderStyle = UIElementBorderStyle.Default
            CaptionVisible = DefaultableBoolean.Default
            MaxColScrollRegions = 0 : MaxRowScrollRegions = 0
            ScrollBounds = ScrollBounds.Default : ScrollStyle = ScrollStyle.Default
            ViewStyle = ViewStyle.MultiBand : ViewStyleBand = ViewStyleBand.Vertical
            Scrollbars = Scrollbars.Default : AutoFitStyle = AutoFitStyle.None
            UseFixedHeaders = False
        End Sub

        Public Property Override As UltraGridOverride
            Get
                Return m_override
            End Get
            Set(value As UltraGridOverride)
                m_override = If(value, New UltraGridOverride(Me))
                OnViewSettingChanged()
            End Set
        End Property
        Public ReadOnly Property Bands As BandsCollection
            Get
                Return m_bands
            End Get
        End Property
        ''' <summary>The grid's rows (the same collection as UltraGrid.Rows).</summary>
        Public ReadOnly Property Rows As RowsCollection
            Get
                Return m_grid.Rows
            End Get
        End Property
        Public Property Appearance As Appearance
        Public Property GroupByBox As GroupByBox
        Public Property EmptyRowSettings As EmptyRowSettings
        Public Property BorderStyle As UIElementBorderStyle
        Public Property CaptionVisible As DefaultableBoolean
        Public Property MaxColScrollRegions As Integer
        Public Property MaxRowScrollRegions As Integer
        Public Property ScrollBounds As ScrollBounds
        Public Property ScrollStyle As ScrollStyle
        Public Property ViewStyle As ViewStyle
        Public Property ViewStyleBand As ViewStyleBand
        Public Property Scrollbars As Scrollbars
        Public Property AutoFitStyle As AutoFitStyle
        Public Property UseFixedHeaders As Boolean

        ''' <summary>Brings the layout settings, band overrides and column settings back to their defaults; data and cell / row appearances stay.</summary>
        Public Sub Reset()
            ResetSettings()
            For Each b As UltraGridBand In m_bands
                b.ResetSettings()
            Next
            m_grid.RebuildView()
        End Sub

        Public Sub PerformAutoResizeColumns(ByVal sameAsAll As Boolean, ByVal autoSizeType As PerformAutoSizeType)
            ' Both arguments are ignored, and every column is resized the same way. In
            ' Infragistics, sameAsAll and autoSizeType choose which rows the sizing measures.
            m_grid.AutoResizeViewColumns()
        End Sub

        Friend Sub OnViewSettingChanged()
            m_grid.ApplyLayoutToView()
        End Sub

        ' ---- settings resolved band first, then layout ----
        Private Function BandOverride() As UltraGridOverride
            Return m_bands(0).Override
        End Function
        Friend ReadOnly Property FilterRowShown As Boolean
            Get
                Dim allow As DefaultableBoolean = BandOverride().AllowRowFiltering
                If allow = DefaultableBoolean.Default Then allow = m_override.AllowRowFiltering
                Dim ui As FilterUIType = BandOverride().FilterUIType
                If ui = FilterUIType.Default Then ui = m_override.FilterUIType
                Return allow = DefaultableBoolean.True AndAlso ui = FilterUIType.FilterRow
            End Get
        End Property
        Friend ReadOnly Property RowSelectorsShown As Boolean
            Get
                Dim v As DefaultableBoolean = BandOverride().RowSelectors
                If v = DefaultableBoolean.Default Then v = m_override.RowSelectors
                Return v <> DefaultableBoolean.False
            End Get
        End Property
        Friend ReadOnly Property ChooserButtonShown As Boolean
            Get
                Dim v As RowSelectorHeaderStyle = BandOverride().RowSelectorHeaderStyle
                If v = RowSelectorHeaderStyle.Default Then v = m_override.RowSelectorHeaderStyle
                Return RowSelectorsShown AndAlso (v = RowSelectorHeaderStyle.ColumnChooserButton OrElse v = RowSelectorHeaderStyle.ColumnChooserButtonFixedSize)
            End Get
        End Property
        Friend ReadOnly Property ColumnMovingAllowed As Boolean
            Get
                Dim v As AllowColMoving = BandOverride().AllowColMoving
                If v = AllowColMoving.Default Then v = m_override.AllowColMoving
                Return v <> AllowColMoving.NotAllowed
            End Get
        End Property

        ' ---- layout XML ----
        ''' <summary>Saves each column's visible position, width and hidden state, keyed by column key.</summary>
        Public Sub SaveAsXml(ByVal path As String)
            Using s As New IO.FileStream(path, IO.FileMode.Create, IO.FileAccess.Write)
                SaveAsXml(s)
            End Using
        End Sub
        ''' <summary>
        ''' Only each column's key, visible position, width and hidden flag are written.
        ''' Infragistics saves the whole layout, including appearances and override settings, so a
        ''' file written here holds much less.
        ''' </summary>
        Public Sub SaveAsXml(ByVal stream As IO.Stream)
            Dim doc As New XmlDocument()
            Dim root As XmlElement = doc.CreateElement("UltraGridLayout")
            doc.AppendChild(root)
            For Each b As UltraGridBand In m_bands
                Dim be As XmlElement = doc.CreateElement("Band")
                be.SetAttribute("Index", b.Index.ToString())
                root.AppendChild(be)
                For Each c As UltraGridColumn In b.Columns
                    Dim ce As XmlElement = doc.CreateElement("Column")
                    ce.SetAttribute("Key", c.Key)
                    ce.SetAttribute("VisiblePosition", c.Header.VisiblePosition.ToString())
                    ce.SetAttribute("Width", c.Width.ToString())
                    ce.SetAttribute("Hidden", If(c.Hidden, "true", "false"))
                    be.AppendChild(ce)
                Next
            Next
            doc.Save(stream)
        End Sub

        ''' <summary>Applies a layout saved by SaveAsXml; columns it names that no longer exist are skipped.</summary>
        Public Sub LoadFromXml(ByVal path As String)
            Using s As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
                LoadFromXml(s)
            End Using
        End Sub
        ''' <summary>
        ''' Only the element names that SaveAsXml above writes are read. A layout file saved by
        ''' Infragistics uses another format, so it yields no "Band" nodes, and the call changes
        ''' nothing apart from the closing column sync.
        ''' </summary>
        Public Sub LoadFromXml(ByVal stream As IO.Stream)
            Dim doc As New XmlDocument() With {.XmlResolver = Nothing}
            doc.Load(stream)
            For Each be As XmlElement In doc.SelectNodes("/UltraGridLayout/Band")
                Dim index As Integer = CInt(be.GetAttribute("Index"))
                If index < 0 OrElse index >= m_bands.Count Then Continue For
                Dim band As UltraGridBand = m_bands(index)
                Dim saved As New Dictionary(Of UltraGridColumn, Integer)
                For Each ce As XmlElement In be.SelectNodes("Column")
                    Dim key As String = ce.GetAttribute("Key")
                    If Not band.Columns.Exists(key) Then Continue For
                    Dim c As UltraGridColumn = band.Columns(key)
                    Dim w As Integer
                    If Integer.TryParse(ce.GetAttribute("Width"), w) AndAlso w > 0 Then c.Width = w
                    c.Hidden = String.Equals(ce.GetAttribute("Hidden"), "true", StringComparison.OrdinalIgnoreCase)
                    Dim p As Integer
                    If Integer.TryParse(ce.GetAttribute("VisiblePosition"), p) Then saved(c) = p
                Next
                Dim order As New List(Of UltraGridColumn)(band.OrderedColumns())
                Dim rank = Function(c As UltraGridColumn) As Double
                               Return If(saved.ContainsKey(c), saved(c), order.IndexOf(c) + 0.5)
                           End Function
                Dim sorted As List(Of UltraGridColumn) = order.OrderBy(rank).ToList()
                band.SetOrder(sorted)
            Next
            m_grid.SyncColumnsToView()
        End Sub
    End Class

    Public Class BandsCollection
        Implements IEnumerable
        Private ReadOnly m_bands As New List(Of UltraGridBand)
        Friend Sub New(ByVal layout As UltraGridLayout)
            ' Exactly one band, at index 0, is ever created, so related child tables of a
            ' hierarchical data source get no band of their own. In Infragistics, each relation
            ' gets its own band.
            m_bands.Add(New UltraGridBand(layout, 0))
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridBand
            Get
                Return m_bands(index)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return m_bands.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_bands.GetEnumerator()
        End Function
    End Class

    Public Class UltraGridBand
        Private ReadOnly m_layout As UltraGridLayout
        Private ReadOnly m_columns As ColumnsCollection
        Private ReadOnly m_order As New List(Of UltraGridColumn)

        Friend Sub New(ByVal layout As UltraGridLayout, ByVal index As Integer)
            m_layout = layout
            Me.Index = index
            m_columns = New ColumnsCollection()
            Override = New UltraGridOverride(layout)
        End Sub

        Public ReadOnly Property Index As Integer
        Public Property Override As UltraGridOverride
        Public Property ColHeaderLines As Integer = 1
        Public ReadOnly Property Columns As ColumnsCollection
            Get
                Return m_columns
            End Get
        End Property
        Friend ReadOnly Property Grid As UltraGrid
            Get
                Return m_layout.Grid
            End Get
        End Property

        Friend Sub ResetSettings()
            Override = New UltraGridOverride(m_layout)
            ColHeaderLines = 1
            For Each c As UltraGridColumn In m_columns
                c.ResetSettings()
            Next
            m_order.Clear()
            For Each c As UltraGridColumn In m_columns
                m_order.Add(c)
            Next
        End Sub

        Friend Sub SetColumns(ByVal cols As IEnumerable(Of UltraGridColumn))
            m_columns.SetItems(cols)
            m_order.Clear()
            m_order.AddRange(m_columns.Items)
        End Sub

        ''' <summary>Columns in visible-position order (hidden ones included).</summary>
        Friend Function OrderedColumns() As List(Of UltraGridColumn)
            Return m_order
        End Function
        Friend Function PositionOf(ByVal c As UltraGridColumn) As Integer
            Return m_order.IndexOf(c)
        End Function
        Friend Sub MoveColumn(ByVal c As UltraGridColumn, ByVal position As Integer)
            If Not m_order.Remove(c) Then Return
            m_order.Insert(Math.Max(0, Math.Min(position, m_order.Count)), c)
        End Sub
        Friend Sub SetOrder(ByVal order As List(Of UltraGridColumn))
            m_order.Clear()
            m_order.AddRange(order)
        End Sub
    End Class

    Public Class ColumnsCollection
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of UltraGridColumn)

        Friend Sub New()
        End Sub
        Friend Sub SetItems(ByVal cols As IEnumerable(Of UltraGridColumn))
            Items.Clear()
            Items.AddRange(cols)
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As UltraGridColumn
            Get
                Return Items(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal key As String) As UltraGridColumn
            Get
                For Each c As UltraGridColumn In Items
                    If String.Equals(c.Key, key, StringComparison.OrdinalIgnoreCase) Then Return c
                Next
                Throw New ArgumentException("Key not found: " & key, "key")
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Function Exists(ByVal key As String) As Boolean
            Return Items.Any(Function(c) String.Equals(c.Key, key, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class UltraGridColumn
        Private ReadOnly m_band As UltraGridBand
        Private ReadOnly m_header As ColumnHeader
        Private m_hidden As Boolean
        Private m_width As Integer = 100
        Private m_activation As Activation

        Friend Sub New(ByVal band As UltraGridBand, ByVal key As String, ByVal index As Integer, ByVal dataType As Type)
            m_band = band
            Me.Key = key
            Me.Index = index
            Me.DataType = dataType
            m_header = New ColumnHeader(Me)
        End Sub

        Friend Sub ResetSettings()
            m_hidden = False
            m_activation = Activation.AllowEdit
            ExcludeFromColumnChooser = ExcludeFromColumnChooser.Default
            m_header.ResetSettings()
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property DataType As Type
        Public ReadOnly Property Band As UltraGridBand
            Get
                Return m_band
            End Get
        End Property
        Public ReadOnly Property Header As ColumnHeader
            Get
                Return m_header
            End Get
        End Property
        Public Property ExcludeFromColumnChooser As ExcludeFromColumnChooser
        Public Property Hidden As Boolean
            Get
                Return m_hidden
            End Get
            Set(value As Boolean)
                m_hidden = value
                m_band.Grid.SyncColumnsToView()
            End Set
        End Property
        Public Property CellActivation As Activation
            Get
                Return m_activation
            End Get
            Set(value As Activation)
                m_activation = value
                m_band.Grid.InvalidateView()
            End Set
        End Property
        Public Property Width As Integer
            Get
                Return m_width
            End Get
            Set(value As Integer)
                m_width = Math.Max(2, value)
                m_band.Grid.SyncColumnsToView()
            End Set
        End Property
        ''' <summary>The width without a view update (the view reports user resizing here).</summary>
        Friend Property StoredWidth As Integer
            Get
                Return m_width
            End Get
            Set(value As Integer)
                m_width = value
            End Set
        End Property

        Friend ReadOnly Property IsNumeric As Boolean
            Get
                Return DataType IsNot Nothing AndAlso (DataType Is GetType(Decimal) OrElse DataType Is GetType(Double) OrElse DataType Is GetType(Single) _
                    OrElse DataType Is GetType(Integer) OrElse DataType Is GetType(Long) OrElse DataType Is GetType(Short) OrElse DataType Is GetType(Byte))
            End Get
        End Property

        ''' <summary>The column's key.</summary>
        Public Overrides Function ToString() As String
            Return Key
        End Function
    End Class

    ''' <summary>
    ''' A column's header. A header handed out in BeforeColPosChanged is a copy carrying the new
    ''' VisiblePosition; the column's own header reports the column's current position.
    ''' </summary>
    Public Class ColumnHeader
        Private ReadOnly m_column As UltraGridColumn
        Private ReadOnly m_copyPosition As Integer = -1
        Private m_caption As String
        Private m_fixed As Boolean

        Friend Sub New(ByVal column As UltraGridColumn)
            m_column = column
        End Sub
        Friend Sub New(ByVal column As UltraGridColumn, ByVal position As Integer)
            m_column = column
            m_copyPosition = position
            m_caption = column.Header.Caption
            m_fixed = column.Header.Fixed
        End Sub
        Friend Sub ResetSettings()
            m_caption = Nothing
            m_fixed = False
            FixedHeaderIndicator = FixedHeaderIndicator.Default
        End Sub

        Public Property FixedHeaderIndicator As FixedHeaderIndicator
        Public Property Caption As String
            Get
                Return If(m_caption, m_column.Key)
            End Get
            Set(value As String)
                m_caption = value
                If m_copyPosition < 0 Then m_column.Band.Grid.SyncColumnsToView()
            End Set
        End Property
        ''' <summary>Fixed columns stay at the left while the others scroll.</summary>
        Public Property Fixed As Boolean
            Get
                Return m_fixed
            End Get
            Set(value As Boolean)
                m_fixed = value
                If m_copyPosition < 0 Then m_column.Band.Grid.SyncColumnsToView()
            End Set
        End Property
        ''' <summary>The position among the band's columns (hidden ones included); setting it moves the column.</summary>
        Public Property VisiblePosition As Integer
            Get
                If m_copyPosition >= 0 Then Return m_copyPosition
                Return m_column.Band.PositionOf(m_column)
            End Get
            Set(value As Integer)
                If m_copyPosition >= 0 Then Return
                m_column.Band.MoveColumn(m_column, value)
                m_column.Band.Grid.SyncColumnsToView()
            End Set
        End Property
    End Class

End Namespace
