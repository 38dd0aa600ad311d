Imports System.Data.SqlClient
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid

''' <summary>Start and load, save, and the gateway they run through.</summary>
Public Class LoadAndSaveTests

    ''' <summary>
    ''' The view query, which excludes COMPANY 'NA' and orders by the first three columns, is the
    ''' reference the grid must match in row count and, row by row, in product name.
    ''' </summary>
    <Fact>
    Public Sub LoadShowsTheViewAsTheScreenLaysItOut()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim band As UltraGridBand = frm.grditems.DisplayLayout.Bands(0)
            Dim view As DataTable = CON.GetDataTable("select * from VwBasedata where COMPANY <> 'NA' order by 1,2,3", Nothing)
            Assert.Equal(view.Rows.Count, frm.grditems.Rows.Count)
            Assert.Equal({"Company Name", "Product Name", "Base"}, {band.Columns(0).Header.Caption, band.Columns(1).Header.Caption, band.Columns(2).Header.Caption})
            ' The three key columns are fixed and disabled, so only columns from 3 onward take
            ' input. Column 3 is bound as Decimal.
            For i As Integer = 0 To 2
                Assert.True(band.Columns(i).Header.Fixed)
                Assert.Equal(Activation.Disabled, band.Columns(i).CellActivation)
            Next
            Assert.Equal(GetType(Decimal), band.Columns(3).DataType)
            Dim nullCells As Integer = 0
            For Each row As UltraGridRow In frm.grditems.Rows
                Assert.NotEqual("NA", row.Cells(0).Value.ToString())
                Assert.Equal(view.Rows(row.Index)(1).ToString(), row.Cells(1).Value.ToString())
                For c As Integer = 3 To row.Cells.Count - 1
                    ' Empty margins must show an ivory background, and filled ones must use the
                    ' form's Num_EditiorComp editor.
                    If IsDBNull(row.Cells(c).Value) Then
                        nullCells += 1
                        Assert.Equal(Color.Ivory, row.Cells(c).Appearance.BackColor)
                    Else
                        Assert.Same(frm.Num_EditiorComp, row.Cells(c).EditorComponent)
                    End If
                Next
            Next
            ' The seed must have at least one empty margin, so the ivory branch has actually been
            ' checked.
            Assert.True(nullCells > 0)
            ' The screen opens on row 0, column 3, and the row label counts from 1, as in "1 of
            ' 12".
            Assert.Same(frm.grditems.Rows(0).Cells(3), frm.grditems.ActiveCell)
            Assert.Equal("1 of " & view.Rows.Count, frm.lblRowNo.Text)
            Assert.Equal("Below Cell", frm.cmbenter.Text)
        Finally
            frm.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub NoLocalDataIniGivesTheLicenceMessage()
        InstallSuite()
        InitApplicationPrep("RPOS7")
        ' RPOS7PATH is pointed at an empty folder, so localdata.ini is not found. Every OpenScreen
        ' starts with InstallSuite, which writes the value back, so later tests are not affected.
        Dim empty As String = IO.Path.Combine(TestDir, "nosuite")
        IO.Directory.CreateDirectory(empty)
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Evvevo").SetValue("RPOS7PATH", empty)
        Messages.Clear()
        Answer(DialogResult.OK)
        ' The connection setup returns False after one OK-answered message box carrying the
        ' licence text.
        Assert.False(common_connection.initializeConnectionObject("RPOS7"))
        Assert.Equal({"Product license information not available!"}, Messages.ToArray())
    End Sub

    ''' <summary>
    ''' The program runs as its own Mono process because it ends the process after the critical
    ''' message. Removing SP_PriceUpdate from this database's sys_procedures is what triggers that
    ''' message.
    ''' </summary>
    <Fact>
    Public Sub MissingPriceUpdateProcedureShowsTheCriticalMessageAndEnds()
        InstallSuite()
        InitApplicationPrep("RPOS7")
        common_connection.initializeConnectionObject("RPOS7")
        Dim db As String = NewDatabase()
        Dim con As New classConnection(db)
        con.ExecuteQry("delete from sys_procedures where name = 'SP_PriceUpdate'", True, Nothing, 30)
        ' seen starts with every window of this title that is already open, the test host's own
        ' included. seen.Add returns True only for an id not seen before, so each new window
        ' receives Return once.
        Dim seen As New HashSet(Of String)(Windows("Margin Settings"))
        Using program As Process = StartMono("PriceUpdate.exe " & db & " RPOS7")
            ' The critical message box is the only window the program shows: Enter presses its OK.
            For i As Integer = 1 To 300
                If program.HasExited Then Exit For
                For Each window As String In Windows("Margin Settings").Where(AddressOf seen.Add)
                    Threading.Thread.Sleep(500)
                    Process.Start("xdotool", "key --window " & window & " Return").WaitForExit()
                Next
                Threading.Thread.Sleep(100)
            Next
            ' The program must exit, with code 0, within a second after the loop ends.
            Assert.True(program.WaitForExit(1000) AndAlso program.ExitCode = 0, "the program did not end after the message")
        End Using
    End Sub

    ''' <summary>
    ''' classConnection is driven directly without the form. The checks run in order: rollback
    ''' leaves 0 rows; the open transaction sees its own uncommitted row; commit keeps 7; a scalar
    ''' with no row is Nothing; and a missing table raises SqlException to the caller.
    ''' </summary>
    <Fact>
    Public Sub GatewayCommitsRollsBackAndReportsFailures()
        InstallSuite()
        InitApplicationPrep("RPOS7")
        common_connection.initializeConnectionObject("RPOS7")
        Dim con As New classConnection(NewDatabase())
        Using t As SqlTransaction = con.BeginTransaction()
            con.ExecuteQry("insert into Med_Margin_log(MML_Tot_Rows, MML_EMP_ID) values(7, 1)", False, t, 30)
            con.RollbackTransaction(t)
        End Using
        Assert.Equal(0, con.GetValueFromTbl("select count(*) from Med_Margin_log", True, Nothing, 30))
        Using t As SqlTransaction = con.BeginTransaction()
            con.ExecuteQry("insert into Med_Margin_log(MML_Tot_Rows, MML_EMP_ID) values(7, 1)", False, t, 30)
            Assert.Equal(1, con.GetDataTable("select * from Med_Margin_log", t).Rows.Count)
            t.Commit()
        End Using
        Assert.Equal(7, con.GetValueFromTbl("select MML_Tot_Rows from Med_Margin_log", True, Nothing, 30))
        Assert.Null(con.GetValueFromTbl("select MML_Tot_Rows from Med_Margin_log where MML_Tot_Rows = 8", True, Nothing, 30))
        Assert.Throws(Of SqlException)(Sub() con.ExecuteQry("select * from no_such_table", True, Nothing, 30))
    End Sub

    ''' <summary>
    ''' Typing 60 into row 0 takes that item's selling price above its MRP. Typing 21 into row 1 is
    ''' a plain edit, so two cells are marked.
    ''' </summary>
    <Fact>
    Public Sub SaveSendsMarkedMarginsAndResetsThoseAboveMrp()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            ' Row 0 holds ACME / Emulsion / Pastel, whose M1 item is 20 margin points below its MRP.
            Dim raised As UltraGridCell = frm.grditems.ActiveCell
            Type(frm, "60")
            Dim plain As UltraGridCell = Cell(frm, 1, 3)
            frm.grditems.ActiveCell = plain
            Type(frm, "21")
            Dim windowTitle As String = "", factoryNames As New List(Of String)
            ' The answers are taken in order: Yes to the save question, the Sub to work the
            ' "Selling Price > MRP" window, then No to the question that follows.
            Answer(DialogResult.Yes,
                   Sub(w As Form)
                       windowTitle = w.Text
                       Dim factory As UltraGrid = w.Controls.OfType(Of TabControl)().Single().TabPages(1).Controls(0)
                       For Each row As UltraGridRow In factory.Rows
                           factoryNames.Add(row.Cells("Name").Value.ToString())
                       Next
                       w.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Next").PerformClick()
                   End Sub,
                   DialogResult.No)
            ' A day-first client, with a Buddhist-era year, still logs the right start time.
            Dim started As DateTime = Now.AddSeconds(-1)
            ' The thread culture is switched only around F6, so the save runs under th-TH and the
            ' asserts run under the usual culture.
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("th-TH")
            Press(frm, Keys.F6)
            Threading.Thread.CurrentThread.CurrentCulture = culture
            Assert.InRange(CDate(CON.GetValueFromTbl("select MML_Start_Time from Med_Margin_log", True, Nothing, 30)), started, Now)
            Assert.Equal("2 cells has been modified." & vbCrLf & "Do you wish to save changes? ", Messages(0))
            Assert.Equal("Margin Setting : Selling Price > MRP", windowTitle)
            Assert.Equal({"ACME EMULSION PASTEL 1L"}, factoryNames.ToArray())
            ' One log row records 2 total rows, one for each marked cell.
            Assert.Equal(1, CON.GetValueFromTbl("select count(*) from Med_Margin_log where MML_Tot_Rows = 2", True, Nothing, 30))
            ' med_margin_reset keeps item 4's previous margin of 60. Afterwards no item's MRP
            ' exceeds its max rate.
            Assert.Equal(60D, CDec(CON.GetValueFromTbl("select mmr_prev_base_margin from med_margin_reset where mmr_item_code = 4", True, Nothing, 30)))
            Assert.Equal(0, CON.GetValueFromTbl("select count(*) from med_item_hdr where mih_mrp > mih_max_rate", True, Nothing, 30))
            ' No reloads the saved values, unmarked.
            Assert.Equal(21D, CDec(Cell(frm, 1, 3).Value))
            Assert.Equal("Total Cells modified = 0", frm.lblCellCnt.Text)
            ' After the save the update button and the grid are enabled again.
            Assert.True(frm.btnUpdate.Enabled AndAlso frm.grditems.Enabled)
        Finally
            frm.Dispose()
        End Try
    End Sub
End Class

''' <summary>The save's ways out before saving, and its MRP window.</summary>
Public Class SaveTests

    <Fact>
    Public Sub NothingToUpdateOrNoLeavesTheScreenUsable()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Press(frm, Keys.F6)
            ' Trim removes any whitespace around the message text before comparing.
            Assert.Equal("Nothing to update!", Messages.Single().Trim())
            Assert.True(frm.grditems.Enabled AndAlso frm.btnUpdate.Enabled AndAlso frm.btnexit.Enabled)
            Type(frm, "19")
            ' After one edit, No to the save question writes nothing to Med_Margin_log and leaves
            ' the screen enabled.
            Answer(DialogResult.No)
            Press(frm, Keys.F6)
            Assert.True(frm.grditems.Enabled AndAlso frm.btnUpdate.Enabled AndAlso frm.btnexit.Enabled)
            Assert.Equal(0, CON.GetValueFromTbl("select count(*) from Med_Margin_log", True, Nothing, 30))
        Finally
            frm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Each failed save records two messages: the save question answered Yes, then the failure. So
    ''' the failure texts land at indexes 1, 3 and 5.
    ''' </summary>
    <Fact>
    Public Sub AFailedSaveIsRolledBackAndReported()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            ' A failing MarginUpdate call, then a failing MarginRecalculate call (60 lifts row 0's
            ' price above its MRP), each undo the whole save.
            Type(frm, "60")
            CON.ExecuteQry("delete from sys_procedures where name = 'MarginUpdate'", True, Nothing, 30)
            Answer(DialogResult.Yes)
            Press(frm, Keys.F6)
            Assert.StartsWith("Save Failed" & vbCrLf, Messages(1))
            ' MarginUpdate is restored before MarginRecalculate is removed, so the second save
            ' passes the first call and fails at the second.
            CON.ExecuteQry("insert into sys_procedures values ('MarginUpdate')", True, Nothing, 30)
            CON.ExecuteQry("delete from sys_procedures where name = 'MarginRecalculate'", True, Nothing, 30)
            Answer(DialogResult.Yes)
            Press(frm, Keys.F6)
            Assert.StartsWith("Save Failed" & vbCrLf, Messages(3))
            ' Neither table holds a row, so both failed saves were undone as a whole.
            Assert.Equal(0, CON.GetValueFromTbl("select count(*) from Med_Margin_log", True, Nothing, 30))
            Assert.Equal(0, CON.GetValueFromTbl("select count(*) from med_margin_reset", True, Nothing, 30))
            ' A transaction that cannot start is reported too, and the screen stays usable.
            Using pending As SqlTransaction = CON.BeginTransaction()
                Answer(DialogResult.Yes)
                Press(frm, Keys.F6)
            End Using
            Assert.StartsWith("Save Failed" & vbCrLf, Messages(5))
            Assert.True(frm.grditems.Enabled AndAlso frm.btnUpdate.Enabled)
        Finally
            frm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' SetSelPriceFromMRP is called directly, with an empty one-column table and its copy, to open
    ''' the MRP window without a save. The window's handling of Escape must set SuppressKeyPress,
    ''' and Next closes it.
    ''' </summary>
    <Fact>
    Public Sub SellingPriceAboveMrpWindowSwallowsKeys()
        Dim frm As frmMarginSetting = OpenScreen()
        Try
            Dim escape As New KeyEventArgs(Keys.Escape)
            Answer(Sub(w As Form)
                       Raise(w, "OnKeyDown", escape)
                       w.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Next").PerformClick()
                   End Sub)
            Dim rows As New DataTable
            rows.Columns.Add("Name")
            frm.SetSelPriceFromMRP(rows, rows.Copy())
            Assert.True(escape.SuppressKeyPress)
        Finally
            frm.Dispose()
        End Try
    End Sub
End Class
