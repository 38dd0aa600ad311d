Imports Infragistics.Win.UltraWinGrid

''' <summary>Grid layout, filter row and column chooser, with replace all on a filter.</summary>
Public Class LayoutAndFilterTests

    ''' <summary>
    ''' Both openings use the same database, so the second opening reads the layout the first one
    ''' stored in med_grid_layoutAP.
    ''' </summary>
    <Fact>
    Public Sub MovedColumnIsStoredAndRestoredAndTheKeyColumnsKeepTheirPlace()
        Dim db As String = NewDatabase()
        Dim frm As frmMarginSetting = OpenScreen(db)
        Dim band As UltraGridBand = frm.grditems.DisplayLayout.Bands(0)
        ' Dragging M1 to position 1, among the three key columns, returns False and shows the
        ' refusal message. M1 stays at visible position 3.
        Assert.False(frm.grditems.DragColumnHeader(band.Columns("M1"), 1))
        Assert.Equal("you cant position any column between (Company Name,Product Name and Base)", Messages.Single())
        Assert.Equal(3, band.Columns("M1").Header.VisiblePosition)
        ' Moving M3 to position 3 is allowed, and the stored layout text then names M3. On
        ' reopening, M1 and M2 have shifted to 4 and 5.
        Assert.True(frm.grditems.DragColumnHeader(band.Columns("M3"), 3))
        Assert.Contains("M3", CStr(CON.GetValueFromTbl("select mgl_value from med_grid_layoutAP", True, Nothing, 30)))
        frm.Close()

        frm = OpenScreen(db)
        Try
            band = frm.grditems.DisplayLayout.Bands(0)
            Assert.Equal({3, 4, 5}, {band.Columns("M3").Header.VisiblePosition, band.Columns("M1").Header.VisiblePosition, band.Columns("M2").Header.VisiblePosition})
            Assert.Empty(Messages)
        Finally
            frm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub FilterNarrowsTheRowsAndReplaceAllTouchesOnlyThoseShown()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            ' shown counts the rows whose Company Name is exactly "Colorama" before filtering. The
            ' filter text "Colo" must keep that same number of rows.
            Dim shown As Integer = frm.grditems.Rows.Cast(Of UltraGridRow)().Count(Function(r) r.Cells(0).Value.ToString() = "Colorama")
            frm.grditems.DisplayLayout.Rows.FilterRow.Cells(0).Value = "Colo"
            ' The row label reads "0 of" followed by the filtered row count.
            Assert.Equal("0 of " & shown, frm.lblRowNo.Text)
            Assert.Equal(shown, frm.grditems.Rows.FilteredInNonGroupByRowCount)
            Dim filterShown As String = ""
            ' The Sub reads the window's last Label, which names the active filter, then sets the
            ' replace value to 33 and clicks Replace.
            Answer(Sub(w As Form)
                       filterShown = w.Controls.OfType(Of Label)().Last().Text
                       w.Controls("txtrep").Text = "33"
                       CType(w.Controls("btnreplace"), Button).PerformClick()
                   End Sub)
            ' Ctrl+Shift+H starts from column 3 of the first row the filter kept.
            frm.grditems.ActiveCell = frm.grditems.Rows.GetFilteredInNonGroupByRows()(0).Cells(3)
            Press(frm, Keys.Control Or Keys.Shift Or Keys.H)
            Assert.Equal("Company Name = Colo", filterShown)
            For Each row As UltraGridRow In frm.grditems.Rows
                For c As Integer = 3 To row.Cells.Count - 1
                    If Not IsDBNull(row.Cells(c).Value) Then
                        ' Every filled margin in a shown row must now be 33, and every filled
                        ' margin in a filtered-out row must be anything else.
                        Assert.Equal(row.IsFilteredOut, row.Cells(c).Value <> 33D)
                    End If
                Next
            Next
            ' The expected count is the number of filled cells from column 3 onward in the shown
            ' rows. Each one was replaced once.
            Assert.Equal("Total Cells Modified = " & frm.grditems.Rows.GetFilteredInNonGroupByRows().Sum(
                Function(r) r.Cells.Cast(Of UltraGridCell)().Skip(3).Count(Function(x) Not IsDBNull(x.Value))), frm.lblCellCnt.Text)
        Finally
            frm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ColumnChooserHidesColumnsAndIsRefusedWhileChangesArePending()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim chooser As ColumnChooserDialog = frm.grditems.ShowColumnChooser()
            ' The chooser lists only the margin columns M1 to M3, not the three key columns.
            ' Unchecking M2 hides that column at once.
            Assert.Equal({"M1", "M2", "M3"}, chooser.ColumnChooserControl.ListedColumns().Select(Function(c) c.Key).ToArray())
            chooser.ColumnChooserControl.SetColumnChecked("M2", False)
            Assert.True(frm.grditems.DisplayLayout.Bands(0).Columns("M2").Hidden)
            chooser.Close()
            ' Typing 25 leaves a pending change. While it is pending, ShowColumnChooser returns
            ' Nothing and shows the refusal message instead.
            Type(frm, "25")
            Assert.Null(frm.grditems.ShowColumnChooser())
            Assert.Equal("Column chooser Settings not available.Clear the changes and try..", Messages.Single())
        Finally
            frm.Dispose()
        End Try
    End Sub
End Class
