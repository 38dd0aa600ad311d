Imports Infragistics.Win.UltraWinGrid

''' <summary>Next / previous filled cell and Enter / Tab.</summary>
Public Class NavigationTests

    <Fact>
    Public Sub EnterGoesBelowOrToTheNextCellAsChosen()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Press(frm, Keys.Enter)
            Assert.Same(Cell(frm, 1, 3), frm.grditems.ActiveCell)
            Dim last As Integer = frm.grditems.Rows.Count - 1
            frm.grditems.ActiveCell = Cell(frm, last, 3)
            Press(frm, Keys.Enter)
            Assert.Same(Cell(frm, last, 4), frm.grditems.ActiveCell)
            frm.cmbenter.SelectedIndex = 1
            frm.grditems.ActiveCell = Cell(frm, 0, 3)
            Press(frm, Keys.Tab)
            Assert.Same(Cell(frm, 0, 4), frm.grditems.ActiveCell)
        Finally
            frm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CtrlNAndCtrlPStepToFilledCellsAcrossRows()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim lastCol As Integer = frm.grditems.DisplayLayout.Bands(0).Columns.Count - 1
            Dim last As Integer = frm.grditems.Rows.Count - 1
            ' Row 1 has no M3 and row 2 only M2: Ctrl+N passes the empty cells.
            frm.grditems.ActiveCell = Cell(frm, 1, 4)
            Press(frm, Keys.Control Or Keys.N)
            Assert.Same(Cell(frm, 2, 4), frm.grditems.ActiveCell)
            ' From the last position Ctrl+N goes on to the next row's first filled margin, and on
            ' the last row stays in it.
            frm.grditems.ActiveCell = Cell(frm, 0, lastCol)
            Press(frm, Keys.Control Or Keys.N)
            Assert.Same(Cell(frm, 1, 3), frm.grditems.ActiveCell)
            frm.grditems.ActiveCell = Cell(frm, last, lastCol)
            Press(frm, Keys.Control Or Keys.N)
            Assert.Equal(last, frm.grditems.ActiveCell.Row.Index)
            Assert.Empty(Messages)
            ' Ctrl+P from the first margin goes back to the last filled margin of the row above.
            frm.grditems.ActiveCell = Cell(frm, 1, 3)
            Press(frm, Keys.Control Or Keys.P)
            Assert.Same(Cell(frm, 0, 3), frm.grditems.ActiveCell)
        Finally
            frm.Dispose()
        End Try
    End Sub
End Class
