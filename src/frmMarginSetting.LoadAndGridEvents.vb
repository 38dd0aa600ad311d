' Loads rows from a database view into a pricing grid, styles it, restores a saved layout and
' tracks which cells the user has edited. Loaddata runs a stored procedure and then binds the
' view. It applies the grid appearance and loads layout XML kept in a table before calling
' ShowEmptyCellAsNonEditable and StoreColInfo. AfterCellUpdate compares each edited cell's Value
' with its Tag and records or drops a "row.col" key in hshRowCol through StoreRowCol, which also
' refreshes the modified-count label. The exit button warns while that table is non-empty, column
' moves re-store column info and save the layout, and row activation updates the "n of m" position
' label.
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid
Imports System.io
Imports System.Reflection
Imports System.Xml

Partial Public Class frmMarginSetting
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clears hshRowCol and the count label before rebinding, because the stored keys are row and
    ''' column indexes that would not match the newly loaded rows.
    ''' </summary>
    Public Sub Loaddata()
        Try
            Dim drBase As DataTable
            Dim col As UltraGridColumn
            lblCellCnt.Text = "Total Cells modified = 0"
            hshRowCol.Clear()
            WriteToEventLog("Loading data from VwBasedata to Grid")
            ' The stored procedure runs first, so the select below reads the view only after it
            ' has completed.
            CON.ExecuteQry("exec SP_PriceUpdate 0", True, Nothing, 0)
            ' Rows whose COMPANY is 'NA' are excluded. The rows are sorted by the first three
            ' columns, which are the ones captioned and frozen below.
            drBase = CON.GetDataTable("select * from VwBasedata where COMPANY <> 'NA' order by 1,2,3", Nothing)
            ' On an empty result the grid is neither rebound nor styled, but the layout restore in
            ' the second Try block still runs.
            If drBase.Rows.Count > 0 Then
                With grditems
                    .DataSource = drBase
                    ' Resetting the layout right after binding discards any earlier styling, so
                    ' every setting that follows is applied from a clean state.
                    .DisplayLayout.Reset()
                    .DisplayLayout.Bands(0).Override.CellAppearance.BackColor = Color.MintCream
                    .DisplayLayout.CaptionVisible = DefaultableBoolean.False
                    .DisplayLayout.Bands(0).Override.WrapHeaderText = DefaultableBoolean.False
                    .DisplayLayout.Bands(0).ColHeaderLines = 2
                    .DisplayLayout.Bands(0).Override.HeaderAppearance.FontData.Bold = DefaultableBoolean.True
                    .DisplayLayout.Override.AllowRowFiltering = DefaultableBoolean.True
                    .DisplayLayout.Override.FilterUIType = Infragistics.Win.UltraWinGrid.FilterUIType.FilterRow
                    .DisplayLayout.Override.AllowDelete = DefaultableBoolean.False
                    .DisplayLayout.Bands(0).Override.AllowColMoving = AllowColMoving.Default
                    .DisplayLayout.Bands(0).Override.AllowColSwapping = AllowColSwapping.Default
                    .DisplayLayout.Bands(0).Override.AllowGroupBy = DefaultableBoolean.False
                    .DisplayLayout.ScrollBounds = ScrollBounds.ScrollToLastItem
                    .DisplayLayout.ScrollStyle = ScrollStyle.Immediate
                    .DisplayLayout.Override.RowSelectorHeaderStyle = RowSelectorHeaderStyle.ColumnChooserButton
                    .DisplayLayout.Override.RowSelectors = DefaultableBoolean.True
                    .DisplayLayout.Override.RowSelectorAppearance.BackColor = Color.White
                    .DisplayLayout.Override.RowSelectorHeaderAppearance.BackColor = Color.White
                    .DisplayLayout.Override.FilterRowSelectorAppearance.BackColor = Color.White
                    .DisplayLayout.Override.SelectTypeRow = SelectType.Extended
                    .DisplayLayout.Override.SelectTypeCol = SelectType.Single
                    .DisplayLayout.Override.SelectTypeCell = SelectType.Extended
                    .DisplayLayout.Override.MultiCellSelectionMode = MultiCellSelectionMode.Standard
                    .DisplayLayout.Override.ColumnSizingArea = ColumnSizingArea.EntireColumn
                    .DisplayLayout.Override.CellClickAction = CellClickAction.CellSelect
                    .DisplayLayout.UseFixedHeaders = True
                    ' Freezing the first three columns keeps company, product and base visible
                    ' during horizontal scrolling. This needs the view to have at least three
                    ' columns.
                    .DisplayLayout.Bands(0).Columns(0).Header.Fixed = True
                    .DisplayLayout.Bands(0).Columns(0).Header.FixedHeaderIndicator = FixedHeaderIndicator.Button
                    .DisplayLayout.Bands(0).Columns(1).Header.Fixed = True
                    .DisplayLayout.Bands(0).Columns(1).Header.FixedHeaderIndicator = FixedHeaderIndicator.Button
                    .DisplayLayout.Bands(0).Columns(2).Header.Fixed = True
                    .DisplayLayout.Bands(0).Columns(2).Header.FixedHeaderIndicator = FixedHeaderIndicator.Button
                    .DisplayLayout.MaxRowScrollRegions = 1
                    .DisplayLayout.MaxColScrollRegions = 1
                    .DisplayLayout.Bands(0).Override.CellAppearance.BorderColor = Color.Turquoise
                    .DisplayLayout.Bands(0).Override.RowAppearance.BorderColor = Color.PaleTurquoise
                    .DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Rounded4
                    .DisplayLayout.Override.BorderStyleHeader = Infragistics.Win.UIElementBorderStyle.None
                    .UseOsThemes = DefaultableBoolean.False
                    .DisplayLayout.Bands(0).Override.ColumnAutoSizeMode = ColumnAutoSizeMode.AllRowsInBand
                    .DisplayLayout.Bands(0).Override.RowAppearance.BackColor = Color.White
                    .DisplayLayout.Bands(0).Override.RowAppearance.ForeColor = Color.Black
                    .DisplayLayout.Bands(0).Override.CellAppearance.FontData.Name = "Verdana"
                    .DisplayLayout.Bands(0).Override.CellAppearance.FontData.SizeInPoints = 9
                    .DisplayLayout.Bands(0).Override.CellAppearance.FontData.Bold = DefaultableBoolean.False
                    .DisplayLayout.Override.DefaultRowHeight = 20
                    .DisplayLayout.Bands(0).Override.FilterCellAppearance.BorderAlpha = Infragistics.Win.Alpha.Default
                    .DisplayLayout.Bands(0).Override.FilterCellAppearance.BorderColor = Color.Black
                    ' Set the selected row back and foreground colors.
                    .DisplayLayout.Override.ActiveRowAppearance.BackColor = Color.WhiteSmoke
                    .DisplayLayout.Override.ActiveRowAppearance.ForeColor = Color.Black
                    .DisplayLayout.Override.ActiveCellAppearance.BackColor = Color.LightCyan
                    .DisplayLayout.Override.ActiveCellAppearance.ForeColor = Color.Black
                    .DisplayLayout.Override.ActiveCellAppearance.BorderColor = Color.Blue
                    .DisplayLayout.Override.FixedCellSeparatorColor = Color.YellowGreen
                    .ContextMenu = New ContextMenu
                    .DisplayLayout.Override.DragDropIndicatorSettings.Color = Color.DarkBlue
                    .DisplayLayout.Override.SelectedRowAppearance.ForeColor = Color.Black
                End With
                With grditems.DisplayLayout.Bands(0)
                    .Columns(0).Header.Caption = "Company Name"
                    .Columns(1).Header.Caption = "Product Name"
                    .Columns(2).Header.Caption = "Base"
                    ' Excluding these columns from the column chooser keeps the user from hiding
                    ' the identifying columns.
                    .Columns(0).ExcludeFromColumnChooser = ExcludeFromColumnChooser.True
                    .Columns(1).ExcludeFromColumnChooser = ExcludeFromColumnChooser.True
                    .Columns(2).ExcludeFromColumnChooser = ExcludeFromColumnChooser.True
                    ' Text columns are made non-editable, so only columns of other types can be
                    ' typed into.
                    For Each col In grditems.DisplayLayout.Bands(0).Columns
                        If col.DataType.ToString = "System.String" Then
                            col.CellActivation = Activation.Disabled
                        ElseIf col.DataType.ToString = "System.Money" Or col.DataType.ToString = "System.Decimal" Then
                        End If
                    Next
                End With

                ' Starts editing at the fourth column, the first one after the frozen ones. This
                ' needs at least one row and four columns.
                grditems.ActiveCell = grditems.Rows(0).Cells(3)
                grditems.ActiveCell.Selected = True
                grditems.Focus()
            End If
        Catch ex As Exception
            MsgBox("Loading failed" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog("Data loading & Column Settings:" & ex.Message)
            ' Leaving here skips the layout restore, so a failed load never applies a layout to a
            ' grid that may not be bound.
            Exit Sub
        End Try

        Try
            Dim dir As String
            Dim pcValue As String
            Dim xmlString As XmlDocument

            dir = System.IO.Path.GetDirectoryName( _
            System.Reflection.Assembly.GetExecutingAssembly().Location)

            ' An empty layout value skips the restore, but the two calls after the If still run.
            pcValue = CStr(CON.GetValueFromTbl("Select mgl_value from med_grid_layoutAP", True, Nothing, 30))
            If pcValue <> "" Then
                xmlString = New XmlDocument()
                ' With no resolver, parsing does not fetch any external entities or DTDs that the
                ' stored XML refers to.
                xmlString.XmlResolver = Nothing
                xmlString.LoadXml(pcValue)
                ' LoadFromXml is given a file path, so the XML is written to a file named "Layout"
                ' next to the executing assembly and read back from there. Each load overwrites
                ' that file.
                xmlString.Save(dir & "\Layout")
                grditems.DisplayLayout.LoadFromXml((dir & "\Layout"))
            End If
            ' These run after the layout is restored, so they act on the final column order and
            ' visibility.
            ShowEmptyCellAsNonEditable()
            StoreColInfo()
        Catch ex As Exception
            MsgBox("Layout Setting failed " & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog("Layout settings:" & ex.Message)
        End Try
    End Sub
    
    ''' <summary>
    ''' Flips each control's current state instead of setting it, so calls must come in pairs: one
    ''' call disables whatever was enabled, and the next call restores it.
    ''' </summary>
    Public Sub EnableDisableControls()
        grditems.Enabled = Not (grditems.Enabled)
        btnUpdate.Enabled = Not (btnUpdate.Enabled)
        btnClear.Enabled = Not (btnClear.Enabled)
        btnModifed.Enabled = Not (btnModifed.Enabled)
        btnexit.Enabled = Not (btnexit.Enabled)
    End Sub
    Private Sub btnexit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnexit.Click
        Try
            Dim strMsg As String = ""
            ' A non-empty hshRowCol means some edited cells have not been saved, so the prompt is
            ' prefixed with a warning.
            If hshRowCol.Count > 0 Then
                strMsg = "Your changes are not updated.." & vbCrLf

            End If
            ' Any answer other than Yes keeps the form open and returns focus to the grid.
            If Windows.Forms.DialogResult.Yes <> MessageBox.Show(strMsg & "Do you want to exit?               ", "Margin Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) Then
                grditems.Focus()
                Exit Sub
            End If
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub
    Private Sub frmMarginSetting_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Try
            ' Double quote, single quote and pipe are swallowed by replacing them with a null
            ' character.
            If e.KeyChar = ControlChars.Quote Or e.KeyChar = Chr(39) Or e.KeyChar = Chr(124) Then
                e.KeyChar = ControlChars.NullChar
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub

    Private Sub frmMarginSetting_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            ' Resize can fire before the form has finished loading, when the panels and buttons
            ' may not be ready to be laid out.
            If Not formloaded Then Exit Sub
            UltraPanel2.Top = 0
            ' The second panel takes the form height minus 110, and the third panel gets whatever
            ' is left of the first panel. With a form 600 high and a first panel 600 high, that
            ' gives 490 and 110.
            UltraPanel2.Height = Me.Height - 110
            UltraPanel3.Height = UltraPanel1.Height - UltraPanel2.Height
            lblRowNo.Location = New Point(10, 5)
            btnUpdate.Location = New Point(10, 35)
            ' Buttons are chained left to right at y=35, each starting where the previous one
            ' ends. An update button at x=10 that is 80 wide puts the clear button at x=90.
            btnClear.Location = New Point(btnUpdate.Bounds.X + btnUpdate.Width, 35)
            btnexit.Location = New Point(btnClear.Bounds.X + btnClear.Width, 35)
            btnModifed.Location = New Point(btnexit.Bounds.X + btnexit.Width, 35)
            lblCellCnt.Location = New Point(btnClear.Bounds.X, 5)
            lblenter.Location = New Point((lblCellCnt.Bounds.X + lblCellCnt.Width) + 10, 5)
            cmbenter.Location = New Point((lblenter.Bounds.X + lblenter.Width) + 10, 5)
            cmbenter.Width = 90
            ' Sized to hold the four buttons and the combo box, plus 100 pixels of spacing.
            UltraPanel4.Width = btnClear.Width + btnUpdate.Width + btnModifed.Width + btnexit.Width + cmbenter.Width + 100
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the cell's Tag as the baseline for the comparison. A value that CDec cannot convert,
    ''' such as DBNull, throws and is reported by the catch block.
    ''' </summary>
    Private Sub grditems_AfterCellUpdate(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.CellEventArgs) Handles grditems.AfterCellUpdate
        Try
            ' Cells in rows with index -1 are ignored.
            If e.Cell.Row.Index <> -1 Then

                Dim newval As Decimal = CDec(e.Cell.Value)
                Dim oldval As Decimal = CDec(e.Cell.Tag)

                ' A blue foreground marks a cell as modified. The scan in the revert branch reads
                ' that colour to decide whether the row still holds edits.
                If (oldval <> newval) And e.Cell.Row.Index <> -1 Then
                    e.Cell.Appearance.ForeColor = Color.Blue
                    e.Cell.Appearance.FontData.Bold = DefaultableBoolean.True
                    e.Cell.Row.Appearance.BackColor = Color.LavenderBlush
                    ' Commits the pending cell edit to the bound DataTable.
                    grditems.UpdateData()
                    Call StoreRowCol("Add", e.Cell.Row.Index, e.Cell.Column.Index)
                Else
                    e.Cell.Tag = Nothing
                    e.Cell.Appearance.ForeColor = Color.Black
                    e.Cell.Appearance.FontData.Bold = DefaultableBoolean.False
                    ' The row tint is cleared first and then restored by the scan below if another
                    ' cell in the row is still blue.
                    e.Cell.Row.Appearance.BackColor = Color.White
                    Call StoreRowCol("Remove", e.Cell.Row.Index, e.Cell.Column.Index)
                    Dim RowCellsenu As CellEnumerator = e.Cell.Row.Cells.GetEnumerator
                    'Check if other cells of the same row are modified. If yes, indicate edited row.
                    While RowCellsenu.MoveNext
                        Dim col As UltraGridCell = RowCellsenu.Current
                        If col.Appearance.ForeColor = Color.Blue Then
                            e.Cell.Row.Appearance.BackColor = Color.LavenderBlush
                            Exit While
                        End If
                    End While
                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Keys have the form "row.col", for example row 4, column 7 gives "4.7". Add skips keys
    ''' already present and Remove skips keys that are absent, so the count is the number of
    ''' distinct modified cells. Returns "" on success and no value when an exception is caught. Any
    ''' other Type only refreshes the label.
    ''' </summary>
    Function StoreRowCol(ByVal Type As String, ByVal Row As Integer, ByVal col As Integer)
        Try
            If Type = "Add" Then
                If Not hshRowCol.ContainsKey(Row & "." & col) Then
                    hshRowCol.Add(Row & "." & col, Row & "." & col)
                End If
            ElseIf Type = "Remove" Then
                If hshRowCol.ContainsKey(Row & "." & col) Then
                    hshRowCol.Remove(Row & "." & col)
                End If
            End If
            lblCellCnt.Text = "Total Cells Modified = " & hshRowCol.Count.ToString
            Return ""
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Column info is stored again before the layout is saved, so both reflect the new column
    ''' position.
    ''' </summary>
    Private Sub grditems_AfterColPosChanged(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.AfterColPosChangedEventArgs) Handles grditems.AfterColPosChanged
        Try
            StoreColInfo()
            Save_layout()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the active row's position and the total row count for lblRowNo.
    ''' </summary>
    Private Sub grditems_AfterRowActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles grditems.AfterRowActivate
        Try
            If Not (grditems.ActiveRow Is Nothing) Then
                Dim Active_Index As Integer = 0
                Dim Active_Row_Index As Integer = 0

                ' Unfiltered and not in the "Show all - F7" state, the position is the index plus
                ' one: index 4 shows "5 of N".
                If (grditems.Rows.Count = grditems.Rows.FilteredInNonGroupByRowCount) And btnModifed.Text <> "Show all - F7" Then
                    Active_Index = grditems.ActiveRow.Index + 1
                ElseIf (grditems.Rows.Count <> grditems.Rows.FilteredInNonGroupByRowCount) Then
                    Active_Index = 0
                    If grditems.ActiveRow.Index <> -1 Then
                        For Each gr As UltraGridRow In grditems.Rows.GetFilteredInNonGroupByRows
                            Active_Index = Active_Index + 1
                            If grditems.ActiveRow.Index = gr.Index Then
                                Exit For
                            End If
                        Next
                    End If
                Else
                    ' Counts rows that are not hidden, and the active row's position is the count
                    ' reached at that row. With rows 0 to 5, rows 1 and 3 hidden and row 4 active,
                    ' the label reads "3 of 4". Returning early skips the label repositioning
                    ' below.
                    If btnModifed.Text = "Show all - F7" Then
                        For Each gr As UltraGridRow In grditems.Rows
                            If gr.Hidden = False Then
                                Active_Row_Index = Active_Row_Index + 1
                            End If
                            If grditems.ActiveRow.Index = gr.Index Then
                                Active_Index = Active_Row_Index
                            End If
                        Next
                        lblRowNo.Text = CStr(Active_Index) & " of " & CStr(Active_Row_Index)
                        Exit Sub
                    End If
                End If
                lblRowNo.Text = CStr(Active_Index) & " of " & CStr(grditems.Rows.FilteredInNonGroupByRowCount)
                ' Repositioned with the same offsets as in Resize, taken from lblCellCnt's current
                ' bounds.
                lblenter.Location = New Point((lblCellCnt.Bounds.X + lblCellCnt.Width) + 10, 5)
                cmbenter.Location = New Point((lblenter.Bounds.X + lblenter.Width) + 10, 5)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub

End Class
