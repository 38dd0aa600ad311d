Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid

''' <summary>Editing a margin marks it, setting it back unmarks it.</summary>
Public Class EditTests

    ''' <summary>
    ''' The screen opens with row 0's first margin cell (column 3) active. Type sends each character
    ''' through Press and then ends the edit with Enter. The quote and pipe characters in the typed
    ''' text are dropped, so "2'5|" arrives as 25.
    ''' </summary>
    <Fact>
    Public Sub EditedMarginIsMarkedAndCountedAndUnmarkedWhenSetBack()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim margin As UltraGridCell = frm.grditems.ActiveCell
            Dim original As Decimal = margin.Value
            ' Quotes and pipes typed on the form are swallowed.
            Type(frm, "2'5|""")
            Assert.Equal(25D, CDec(margin.Value))
            Assert.Equal(Color.Blue, margin.Appearance.ForeColor)
            Assert.Equal(DefaultableBoolean.True, margin.Appearance.FontData.Bold)
            Assert.Equal(Color.LavenderBlush, margin.Row.Appearance.BackColor)
            Assert.Equal("Total Cells Modified = 1", frm.lblCellCnt.Text)
            ' Column 3 of row 0 in the bound DataTable must hold 25 as well, so the edit reaches
            ' the data source and not only the displayed cell.
            Assert.Equal(25D, CDec(CType(frm.grditems.DataSource, DataTable).Rows(0)(3)))

            ' The screen opens with Enter set to "Below Cell", so the margin is made active again
            ' before the original value is typed back.
            frm.grditems.ActiveCell = margin
            ' The original is written with the invariant culture so its decimal separator is a dot
            ' on any thread culture. Typing it back must clear the blue bold mark and the row
            ' colour and bring the count from 1 back to 0.
            Type(frm, original.ToString(Globalization.CultureInfo.InvariantCulture))
            Assert.Equal(Color.Black, margin.Appearance.ForeColor)
            Assert.Equal(Color.White, margin.Row.Appearance.BackColor)
            Assert.Equal("Total Cells Modified = 0", frm.lblCellCnt.Text)
        Finally
            frm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' F2 and Backspace each open the editor. Escape is pressed after each one to leave edit mode
    ''' before the next key is tried.
    ''' </summary>
    <Fact>
    Public Sub EditKeysEnterEditModeAndAnEmptiedValueIsRefused()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim margin As UltraGridCell = frm.grditems.ActiveCell
            Dim original As Object = margin.Value
            Press(frm, Keys.F2)
            Assert.True(margin.IsInEditMode)
            Press(frm, Keys.Escape)
            Press(frm, Keys.Back)
            Assert.True(margin.IsInEditMode)
            Press(frm, Keys.Escape)
            frm.grditems.ActiveCell = margin
            ' Delete empties the editor; ending the edit with nothing in it is refused.
            Press(frm, Keys.Delete)
            Assert.True(margin.IsInEditMode)
            Assert.Equal(0, frm.grditems.ActiveCell.EditorResolved.TextLength)
            ' The refusal shows a message box. OK is queued for it, and the harness watcher
            ' records its text in Messages for the check below.
            Answer(DialogResult.OK)
            Press(frm, Keys.Enter)
            Assert.Contains("Empty values not allowed", Messages)
            Assert.Equal(original, margin.Value)
            ' The cell keeps its loaded value and nothing is counted, since the emptied edit never
            ' counts as a change.
            Assert.Equal("Total Cells modified = 0", frm.lblCellCnt.Text)
            ' A text column takes no edit, a double click on a margin does.
            frm.grditems.ActiveCell = Cell(frm, 0, 0)
            Press(frm, Keys.F2)
            Assert.False(Cell(frm, 0, 0).IsInEditMode)
            frm.grditems.ActiveCell = margin
            ' The grid's protected OnDoubleClickCell is called by reflection with event args for
            ' the margin cell. This stands in for a real double click.
            Dim doubleClick As Reflection.MethodInfo = GetType(UltraGrid).GetMethod("OnDoubleClickCell", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            doubleClick.Invoke(frm.grditems, {New DoubleClickCellEventArgs(margin)})
            Assert.True(margin.IsInEditMode)
        Finally
            frm.Dispose()
        End Try
    End Sub
End Class
