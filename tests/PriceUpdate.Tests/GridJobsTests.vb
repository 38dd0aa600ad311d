Imports Infragistics.Win.UltraWinGrid

''' <summary>Copy and paste, undo, find a column, find and replace.</summary>
Public Class GridJobsTests

    ''' <summary>
    ''' Ctrl+C copies the active cell, row 0's margin, which holds 18 on the seeded data. Ctrl+V
    ''' then writes that value into the active cell, or into every selected cell of a single-column
    ''' selection.
    ''' </summary>
    <Fact>
    Public Sub CopyPastesIntoTheCellASelectionOfOneColumnAndTheWholeColumn()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim grid As UltraGrid = frm.grditems
            Press(frm, Keys.Control Or Keys.C)
            grid.ActiveCell = Cell(frm, 1, 3)
            Press(frm, Keys.Control Or Keys.V)
            Assert.Equal(18D, CDec(Cell(frm, 1, 3).Value))
            ' A selection grows down one column; a cell of another column is refused.
            grid.ActiveCell = Cell(frm, 1, 4)
            ' Shift+Down extends the selection from row 1 to row 2 in column 4. The Shift+Right
            ' that follows must leave the count at 2, so no cell of column 5 joins.
            Press(frm, Keys.Shift Or Keys.Down)
            Press(frm, Keys.Shift Or Keys.Right)
            Assert.Equal(2, grid.Selected.Cells.Count)
            Press(frm, Keys.Control Or Keys.V)
            Assert.Equal({18D, 18D}, {CDec(Cell(frm, 1, 4).Value), CDec(Cell(frm, 2, 4).Value)})
            ' Ctrl+Shift+V fills the filled cells of the column; empty ones stay empty.
            grid.ActiveCell = Cell(frm, 3, 5)
            ' Ctrl+Shift+V from row 3, column 5 writes 18 only into that column's filled cells,
            ' rows 3 to 5 here. The loop checks that every other row keeps DBNull.
            Press(frm, Keys.Control Or Keys.Shift Or Keys.V)
            For Each row As UltraGridRow In grid.Rows
                If row.Index >= 3 AndAlso row.Index <= 5 Then Assert.Equal(18D, CDec(row.Cells(5).Value)) Else Assert.True(IsDBNull(row.Cells(5).Value))
            Next
            ' Pasted cells are marked like typed edits. The count adds up as 1 (row 1, column 3) +
            ' 2 (rows 1 and 2, column 4) + 3 (rows 3 to 5, column 5) = 6.
            Assert.Equal(Color.Blue, Cell(frm, 4, 5).Appearance.ForeColor)
            Assert.Equal("Total Cells Modified = 6", frm.lblCellCnt.Text)
            ' Ctrl+N keeps the selection in one column, so Ctrl+V then writes the active cell alone.
            grid.ActiveCell = Cell(frm, 6, 3)
            ' Two Ctrl+N presses start from row 6, column 3, and then copy and paste follow.
            Press(frm, Keys.Control Or Keys.N)
            Press(frm, Keys.Control Or Keys.N)
            Press(frm, Keys.Control Or Keys.C)
            Press(frm, Keys.Control Or Keys.V)
            ' Column 5 still holds 18, and rows 7 and 8 of column 4 keep different values, 21 and
            ' 12. So the paste did not spread one value over several cells.
            Assert.Equal({18D, 21D, 12D}, {CDec(Cell(frm, 3, 5).Value), CDec(Cell(frm, 7, 4).Value), CDec(Cell(frm, 8, 4).Value)})
            ' Messages must be empty for the whole test, so the refused cross-column selection
            ' earlier showed no message box either.
            Assert.Empty(Messages)
        Finally
            frm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub UndoPutsTheOriginalValueBack()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim margin As UltraGridCell = frm.grditems.ActiveCell
            Type(frm, "30")
            ' The margin is made active again after Type's Enter, because Ctrl+Z acts on the
            ' active cell.
            frm.grditems.ActiveCell = margin
            Press(frm, Keys.Control Or Keys.Z)
            ' Undo restores the loaded 18 rather than a previous keystroke. It also clears the
            ' blue mark and brings the count back from 1 to 0.
            Assert.Equal(18D, CDec(margin.Value))
            Assert.Equal(Color.Black, margin.Appearance.ForeColor)
            Assert.Equal("Total Cells Modified = 0", frm.lblCellCnt.Text)
        Finally
            frm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Ctrl+F opens a modal window with a single TextBox. The harness watcher runs the queued Sub
    ''' on it. The Sub reads the box's autocomplete list and presses Enter on "M3" through the
    ''' protected OnKeyDown.
    ''' </summary>
    <Fact>
    Public Sub FindDataFieldGoesToTheColumnOfTheActiveRow()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim suggestions As New List(Of String)
            Answer(Sub(w As Form)
                       Dim box As TextBox = w.Controls.OfType(Of TextBox)().Single()
                       suggestions.AddRange(box.AutoCompleteCustomSource.Cast(Of String)())
                       box.Text = "M3"
                       Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                   End Sub)
            ' From row 2, column 3, asking for M3 lands on column 5 of the same row. The column
            ' changes and the row does not.
            frm.grditems.ActiveCell = Cell(frm, 2, 3)
            Press(frm, Keys.Control Or Keys.F)
            Assert.Same(Cell(frm, 2, 5), frm.grditems.ActiveCell)
            Assert.Contains("Company Name", suggestions)
            Assert.Contains("M1", suggestions)
            ' This second search types "M1" but presses Escape. The active cell must stay where
            ' the first search left it.
            Answer(Sub(w As Form)
                       Dim box As TextBox = w.Controls.OfType(Of TextBox)().Single()
                       box.Text = "M1"
                       Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Escape))
                   End Sub)
            Press(frm, Keys.Control Or Keys.F)
            Assert.Same(Cell(frm, 2, 5), frm.grditems.ActiveCell)
        Finally
            frm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' typed is created outside the Sub so its KeyChar can still be read after the window has
    ''' closed. A letter pressed in the replace box is turned into ChrW(0).
    ''' </summary>
    <Fact>
    Public Sub FindAndReplaceReplacesValuesStartingWithTheFindValue()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim typed As New KeyPressEventArgs("a"c)
            Answer(Sub(w As Form)
                       Dim find As Control = w.Controls("txtfind"), replace As Control = w.Controls("txtrep")
                       Dim button As Button = w.Controls("btnreplace")
                       ' OnKeyPress is raised by reflection with the letter "a" on the replace
                       ' box, the way a keystroke would reach it.
                       Raise(replace, "OnKeyPress", typed)
                       replace.Text = "100"
                       find.Text = ""
                       button.PerformClick()
                       find.Text = "2"
                       button.PerformClick()
                       replace.Text = "5"
                       ' Only this last state, find "2" with replace "5", replaces anything. The
                       ' first two clicks each end in a message instead.
                       button.PerformClick()
                   End Sub)
            Press(frm, Keys.Control Or Keys.H)
            Assert.Equal(ChrW(0), typed.KeyChar)
            ' The earlier steps record three refusals in this order: the limit, an empty find
            ' value, and an empty replace value.
            Assert.Equal({"Value exceeds the limit!", "Enter find value", "Enter replace value"}, Messages.ToArray())
            ' 20, 22, 25, 20 and 21 start with "2"; 18, 15, 14, 17, 12 and 10 do not.
            Dim values As New List(Of Decimal)
            For Each row As UltraGridRow In frm.grditems.Rows
                For c As Integer = 3 To 5
                    If Not IsDBNull(row.Cells(c).Value) Then values.Add(CDec(row.Cells(c).Value))
                Next
            Next
            ' Values are gathered row by row across columns 3 to 5, skipping DBNull, which gives
            ' 11 values. The five that started with "2" became 5, matching the count of 5 below.
            Assert.Equal({18D, 5D, 5D, 15D, 5D, 14D, 17D, 5D, 5D, 12D, 10D}, values.ToArray())
            Assert.Equal("Total Cells Modified = 5", frm.lblCellCnt.Text)
        Finally
            frm.Dispose()
        End Try
    End Sub
End Class
