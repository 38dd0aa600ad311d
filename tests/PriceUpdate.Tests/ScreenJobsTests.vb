Imports Infragistics.Win.UltraWinGrid

''' <summary>Refresh, show modified, exit, colourant margin.</summary>
Public Class ScreenJobsTests

    ''' <summary>
    ''' Typing 30 into the active cell leaves a pending change, and answering Yes to the refresh
    ''' warning must reload the stored value and clear every modified mark.
    ''' </summary>
    <Fact>
    Public Sub RefreshWarnsOfPendingChangesAndReloads()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Type(frm, "30")
            ' The reply is set up before the key press that raises the question.
            Answer(DialogResult.Yes)
            Press(frm, Keys.F5)
            Assert.Equal("Your changes will be ignored! wish to continue refreshing ?", Messages.Single())
            Assert.Equal(18D, CDec(Cell(frm, 0, 3).Value))
            ' The row must no longer carry the LavenderBlush back colour that a modified row is
            ' checked against.
            Assert.NotEqual(Color.LavenderBlush, Cell(frm, 0, 3).Row.Appearance.BackColor)
            Assert.Equal("Total Cells modified = 0", frm.lblCellCnt.Text)
            Assert.True(frm.btnClear.Enabled AndAlso frm.grditems.Enabled)
        Finally
            frm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ShowModifiedHidesUnchangedRowsAndShowAllBringsThemBack()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Type(frm, "30")
            Press(frm, Keys.F7)
            Assert.Equal("Show all - F7", frm.btnModifed.Text)
            ' After F7 only row 0, the edited one, may stay visible; the indexes of all unhidden
            ' rows are compared as an array.
            Assert.Equal({0}, frm.grditems.Rows.Cast(Of UltraGridRow)().Where(Function(r) Not r.Hidden).Select(Function(r) r.Index).ToArray())
            frm.grditems.ActiveCell = Cell(frm, 0, 3)
            ' The row counter counts only visible rows, so the single shown row reads "1 of 1".
            Assert.Equal("1 of 1", frm.lblRowNo.Text)
            Press(frm, Keys.F7)
            Assert.Equal("Show modified - F7", frm.btnModifed.Text)
            Assert.DoesNotContain(frm.grditems.Rows.Cast(Of UltraGridRow)(), Function(r) r.Hidden)
        Finally
            frm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ExitAsksWarnsOfPendingChangesAndNoKeepsTheScreen()
        Dim frm As frmMarginSetting = OpenScreen()
        Type(frm, "30")
        Answer(DialogResult.No)
        Press(frm, Keys.F12)
        Assert.Equal("Your changes are not updated.." & vbCrLf & "Do you want to exit?", Messages.Single().TrimEnd())
        ' Answering No leaves the screen open.
        Assert.True(frm.Visible)
        Dim altF4 As New KeyEventArgs(Keys.Alt Or Keys.F4)
        ' Alt+F4 is raised straight through OnKeyDown, and the screen must swallow it by setting
        ' SuppressKeyPress.
        Raise(frm, "OnKeyDown", altF4)
        Assert.True(altF4.SuppressKeyPress)
        Answer(DialogResult.Yes)
        Press(frm, Keys.F12)
        ' With Yes the exit goes through and disposes the form, which is why this test has no
        ' Finally block.
        Assert.True(frm.IsDisposed)
    End Sub

    <Fact>
    Public Sub ColourantMarginIsAppliedAndPricesAboveMrpAreReset()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim current As String = "", resetTitle As String = ""
            ' The answers are handed out in the order the dialogs appear: the margin-entry window,
            ' OK for the empty-margin message, Yes to confirm the update, then the window listing
            ' selling prices above MRP.
            Answer(Sub(w As Form)
                       current = w.Controls("txtold").Text
                       Dim apply As Button = w.Controls("btnapply")
                       ' The first Apply is clicked with the new margin still empty, which raises
                       ' "Enter new margin %" before 40 is filled in.
                       apply.PerformClick()
                       w.Controls("txtnewMarPer").Text = "40"
                       apply.PerformClick()
                   End Sub,
                   DialogResult.OK,
                   DialogResult.Yes,
                   Sub(w As Form)
                       resetTitle = w.Text
                       w.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Next").PerformClick()
                   End Sub)
            Press(frm, Keys.Control Or Keys.F1)
            Assert.Equal("6.00", current)
            Assert.Equal({"Enter new margin %", "Do you wish to update Colourant Margin %? ", "Colorant Margin update completed..."}, Messages.ToArray())
            Assert.Equal("Margin Setting : Selling Price > MRP", resetTitle)
            ' Both item headers and shade cards must carry the new 40 margin.
            Assert.True(CInt(CON.GetValueFromTbl("select count(*) from med_item_hdr where mih_color_margin = 40", True, Nothing, 30)) > 0)
            Assert.True(CInt(CON.GetValueFromTbl("select count(*) from med_shade_card where msc_color_margin = 40", True, Nothing, 30)) > 0)
            ' Item 1 must keep a margin of 0, so the update is not applied to every item.
            Assert.Equal(0D, CDec(CON.GetValueFromTbl("select mih_color_margin from med_item_hdr where mih_item_code = 1", True, Nothing, 30)))
            ' After the reset window, no item or shade card may be left with its MRP above its max
            ' rate.
            Assert.Equal(0, CON.GetValueFromTbl("select count(*) from med_item_hdr where mih_mrp > mih_max_rate", True, Nothing, 30))
            Assert.Equal(0, CON.GetValueFromTbl("select count(*) from med_shade_card where msc_mrp > msc_max_rate", True, Nothing, 30))
            ' A failing MarginUpdate call rolls the whole update back and says so.
            CON.ExecuteQry("delete from sys_procedures where name = 'MarginUpdate'", True, Nothing, 30)
            ' Clearing the messages makes the next check see only the second run's messages.
            Messages.Clear()
            ' With the MarginUpdate row deleted from sys_procedures, this run enters 8 and applies
            ' it at once.
            Answer(Sub(w As Form)
                       w.Controls("txtnewMarPer").Text = "8"
                       CType(w.Controls("btnapply"), Button).PerformClick()
                   End Sub,
                   DialogResult.Yes)
            Press(frm, Keys.Control Or Keys.F1)
            Assert.Equal({"Do you wish to update Colourant Margin %? ", "Update failed"}, Messages.ToArray())
            ' No item holds the margin 8, showing that the failed run left nothing behind.
            Assert.Equal(0, CON.GetValueFromTbl("select count(*) from med_item_hdr where mih_color_margin = 8", True, Nothing, 30))
        Finally
            frm.Dispose()
        End Try
    End Sub
End Class
