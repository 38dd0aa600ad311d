' Runs the small modal dialog ModWndw for several margin-setting tasks, plus helper routines for
' the grditems grid. The button and key handlers choose what to do from the dialog's window title
' and the name of the button pressed. Applying a colourant margin runs a chain of SQL updates and
' stored procedures inside one transaction on CON, driving ProgBar as it goes. Find and replace
' values are handed back through Repstr, FindStr and Col2Focus before the dialog closes. Numeric
' input on the dialog is filtered and capped at 99.99, and typing into a grid cell replaces the
' cell's whole text.
Partial Public Class frmMarginSetting
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds hshColVsPos from scratch, keyed by each column's header VisiblePosition, with the
    ''' column's ToString text as the value. Because the cache is cleared first, an exception
    ''' partway through leaves only the columns added before the failure.
    ''' </summary>
    Public Sub StoreColInfo()
        Try
            hshColVsPos.Clear()
            Dim col As Infragistics.Win.UltraWinGrid.UltraGridColumn
            For Each col In grditems.DisplayLayout.Bands(0).Columns
                If Not col.ToString.Contains(" [hidden]") Then 'exclude group column names while storing in cache
                    hshColVsPos.Add(col.Header.VisiblePosition, col.ToString)
                End If
            Next col
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            modcommon.WriteToEventLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one "Caption = Value" line per filter-row cell that has text, joined by CRLF, or ""
    ''' when no cell is filtered. For example, Name filtered on abc and Tax on 5 give "Name = abc"
    ''' and "Tax = 5" on two lines. If an exception is shown and logged, no Return runs, so the
    ''' caller receives Nothing.
    ''' </summary>
    Public Function GetFilter() As String
        Try
            Dim consolidatedfilter As String = ""
            Dim cell As Infragistics.Win.UltraWinGrid.UltraGridCell
            For Each cell In grditems.DisplayLayout.Rows.FilterRow.Cells
                ' The empty test uses the cell's displayed Text, but the appended part uses its
                ' underlying Value.
                If cell.Text <> "" Then
                    ' IIf adds the CRLF separator only when something is already in the string, so
                    ' there is no leading or trailing break.
                    consolidatedfilter = consolidatedfilter & IIf(consolidatedfilter.Length > 0, vbCrLf, "") & cell.Column.Header.Caption & " = " & cell.Value.ToString
                End If
            Next cell
            Return consolidatedfilter
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            modcommon.WriteToEventLog(ex.Message)
        End Try
    End Function

    Public Sub modwndw_load(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Needs the dialog to contain a control keyed txtrep; nothing here catches an exception if
        ' it is absent.
        ModWndw.Controls("txtrep").Focus()
    End Sub

    ''' <summary>
    ''' Shared Click handler for every dialog button. It picks the branch from ModWndw.Text, then
    ''' from the clicked button's Name, so both strings must match the dialog exactly.
    ''' </summary>
    Public Sub btn_clik(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim btn As Button = sender
            Dim newColourantMar As Decimal
            If ModWndw.Text = "Colourant Margin Setting" Then
                If btn.Name = "btnapply" Then
                    WriteToEventLog("Applying margin")
                    If Trim(ModWndw.Controls.Item("txtnewMarPer").Text) <> "" Then
                        newColourantMar = 0.0
                        ' Val reads only the leading numeric part: "12.5abc" gives 12.5, and text
                        ' with no leading number gives 0.
                        newColourantMar = Val(ModWndw.Controls.Item("txtnewMarPer").Text)
                        ' Answering No goes to the Else branch below. That branch only refocuses
                        ' the box, so no transaction is ever started.
                        If MessageBox.Show("Do you wish to update Colourant Margin %? ", "Colourant Margin Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                            ' These controls are hidden or disabled for the whole update, and the
                            ' Finally block turns them back on whether the update succeeds or
                            ' fails.
                            UltraLabel1.Visible = False
                            UltraLabel2.Visible = False
                            UltraLabel3.Visible = False
                            UltraLabel4.Visible = False
                            lblRowNo.Visible = False
                            cmbenter.Enabled = False
                            lblcv.Visible = False
                            lblfnd.Visible = False
                            lblrep.Visible = False
                            lblsplpaste.Visible = False
                            ProgBar.Visible = True
                            ProgBar.Width = UltraPanel5.Width - 20
                            ProgBar.Location = New System.Drawing.Point(5, 35)
                            ProgBar.Appearance.BackColor = Color.WhiteSmoke
                            ProgBar.Appearance.ForeColor = Color.Red
                            ProgBar.FillAppearance.BackColor = Color.Green
                            ProgBar.FillAppearance.ForeColor = Color.White
                            ProgBar.Minimum = 1 'init value when minimum is 1
                            ProgBar.Step = 1 'step minimum
                            ProgBar.Style = Infragistics.Win.UltraWinProgressBar.ProgressBarStyle.Continuous
                            ProgBar.UseOsThemes = Infragistics.Win.DefaultableBoolean.False
                            ProgBar.SegmentWidth = 10 'Width of each Segment
                            ' Value starts at 1, equal to Minimum, so each successful item call
                            ' moves the bar forward by exactly one.
                            ProgBar.Value = ProgBar.Step 'init value when minimum and step is used
                            Me.Cursor = Cursors.WaitCursor
                            ' Every statement below shares this one transaction, and nothing is
                            ' kept until Commit. A failure inside the two per-item loops is logged
                            ' and, like any other exception, rolls back all of it, including the
                            ' header margin update.
                            Using CurrentTrans As Object = CON.BeginTransaction
                                Dim I, I1, k As Integer
                                Dim oRsCol As DataTable
                                Dim strqrycol As String
                                Dim strqrycolval As String
                                Dim oRsCol2 As DataTable
                                Dim strqrysplcol2val As String
                                Try
                                    ' Apply and Cancel are hidden so the dialog cannot be used
                                    ' again mid-run. Refresh repaints it now, because the loop
                                    ' below holds the UI thread.
                                    ModWndw.Controls.Item("btnapply").Visible = False
                                    ModWndw.Controls.Item("btncancel").Visible = False
                                    ModWndw.Controls.Item("lblstat").Visible = True
                                    ModWndw.Refresh()
                                    ' Sets the same header colourant margin on every item code
                                    ' from 2 to 500000 before the per-item procedure calls.
                                    CON.ExecuteQry("update med_item_hdr set Mih_color_margin = " & newColourantMar & " where mih_item_code between 2 and 500000", False, CurrentTrans, 0)
                                    ' Returns one row per item in the same code range, with its
                                    ' tax rate and three category names. The category joins are
                                    ' LEFT joins, so a missing category becomes DBNull, which
                                    ' ToString turns into "". The tax join is an inner join, so
                                    ' items with no matching tax code are left out.
                                    strqrycol = "select mtm_tngst_rate TaxPerc,C2.MCD_CAT_NAME Cat2,C4.MCD_CAT_NAME Cat4,C3.MCD_CAT_NAME Cat3 FROM MED_ITEM_HDR with (nolock) "
                                    strqrycol += "LEFT JOIN MED_CATEGORY_DTL C2 ON C2.MCD_CAT_CODE = MIH_CATEGORY_2 AND C2.MCD_CAT_ANAME = 'MIH_CATEGORY_2' "
                                    strqrycol += "LEFT JOIN MED_CATEGORY_DTL C4 ON C4.MCD_CAT_CODE = MIH_CATEGORY_4 AND C4.MCD_CAT_ANAME = 'MIH_CATEGORY_4' "
                                    strqrycol += "LEFT JOIN MED_CATEGORY_DTL C3 ON C3.MCD_CAT_CODE = MIH_CATEGORY_3 AND C3.MCD_CAT_ANAME = 'MIH_CATEGORY_3' "
                                    strqrycol += "inner join med_tax_mast on mtm_tax_code = MIH_SALETAX_CODE where MIH_ITEM_CODE BETWEEN 2 AND 500000 order by mih_item_code"

                                    oRsCol = CON.GetDataTable(strqrycol, CurrentTrans)
                                    If oRsCol.Rows.Count > 0 Then
                                        ' Minimum and starting Value are both 1, so Maximum is the
                                        ' row count plus 1. With 200 rows the bar runs from 1 to
                                        ' 201 after 200 successful calls.
                                        ProgBar.Maximum = oRsCol.Rows.Count + 1
                                        For I = 0 To oRsCol.Rows.Count - 1
                                            ' Builds a MarginUpdate call with its arguments in
                                            ' this order: an empty first argument, Cat2, Cat4,
                                            ' Cat3, margin, 1 and the tax rate. Each category has
                                            ' its quotes doubled. Example: Gloss, an empty Cat4,
                                            ' Base A, margin 12.5 and tax 5 give MarginUpdate
                                            ' '','Gloss','','Base A',12.5,1,5.
                                            strqrycolval = "MarginUpdate '','" & oRsCol.Rows(I).Item("Cat2").ToString.Replace("'", "''") & "','" & oRsCol.Rows(I).Item("Cat4").ToString.Replace("'", "''") & "','" & oRsCol.Rows(I).Item("Cat3").ToString.Replace("'", "''") & "'," & newColourantMar & ",1," & oRsCol.Rows(I).Item("TaxPerc").ToString
                                            Try
                                                CON.ExecuteQry(strqrycolval, False, CurrentTrans, 0)
                                                ProgBar.Value = ProgBar.Value + 1
                                                ' DoEvents lets the bar repaint during the loop; the
                                                ' hidden buttons keep it from being started a second
                                                ' time.
                                                Application.DoEvents()
                                            Catch ex As Exception
                                                ' The failing statement is logged, then rethrown so
                                                ' that the outer Catch rolls back the whole
                                                ' transaction.
                                                WriteToEventLog("MarginUpdate Procedure throws error" & ex.Message)
                                                WriteToEventLog(strqrycolval)
                                                Throw
                                            End Try
                                        Next I
                                    End If
                                    ProgBar.Visible = False
                                    Me.Cursor = Cursors.Arrow
                                    ' The dialog is closed here, but the checks below still run
                                    ' inside the same open transaction.
                                    ModWndw.Close()
                                    I = 0
                                    I1 = 0
                                    ' Counts item headers and shade cards whose MRP is greater
                                    ' than their max rate. Either count being above zero triggers
                                    ' the reset path.
                                    I = CON.GetValueFromTbl("Select count(mih_item_code) from med_item_hdr where mih_mrp > mih_max_rate", False, CurrentTrans, 30)
                                    I1 = CON.GetValueFromTbl("Select count(MSC_PARENT_ITEM_CODE) from med_shade_card where msc_mrp > msc_max_rate", False, CurrentTrans, 30)
                                    If I > 0 Or I1 > 0 Then
                                        ' These three procedures run in this order, each with
                                        ' argument 1, before the per-row recalculation.
                                        CON.ExecuteQry("InsertMarginResetItem 1", False, CurrentTrans, 0)
                                        CON.ExecuteQry("InsertMarginReset 1", False, CurrentTrans, 0)
                                        CON.ExecuteQry("MarginRecalculateItem 1", False, CurrentTrans, 0)
                                        strqrycol = "select mtm_tngst_rate TaxPerc,C2.MCD_CAT_NAME Cat2,C4.MCD_CAT_NAME Cat4,C3.MCD_CAT_NAME Cat3 FROM MED_ITEM_HDR with (nolock) "
                                        strqrycol += "LEFT JOIN MED_CATEGORY_DTL C2 ON C2.MCD_CAT_CODE = MIH_CATEGORY_2 AND C2.MCD_CAT_ANAME = 'MIH_CATEGORY_2' "
                                        strqrycol += "LEFT JOIN MED_CATEGORY_DTL C4 ON C4.MCD_CAT_CODE = MIH_CATEGORY_4 AND C4.MCD_CAT_ANAME = 'MIH_CATEGORY_4' "
                                        strqrycol += "LEFT JOIN MED_CATEGORY_DTL C3 ON C3.MCD_CAT_CODE = MIH_CATEGORY_3 AND C3.MCD_CAT_ANAME = 'MIH_CATEGORY_3' "
                                        ' The same row set as the first query, but this time
                                        ' ordered by tax rate instead of item code.
                                        strqrycol += "inner join med_tax_mast on mtm_tax_code = MIH_SALETAX_CODE where MIH_ITEM_CODE BETWEEN 2 AND 500000 order by mtm_tngst_rate"

                                        oRsCol2 = CON.GetDataTable(strqrycol, CurrentTrans)
                                        If oRsCol2.Rows.Count > 0 Then
                                            For k = 0 To oRsCol2.Rows.Count - 1
                                                ' MarginRecalculate takes its arguments in a
                                                ' different order from MarginUpdate: 1, the tax
                                                ' rate, then Cat2, Cat4, Cat3. Example:
                                                ' 1,5,'Gloss','','Base A'.
                                                strqrysplcol2val = "MarginRecalculate 1," & oRsCol2.Rows(k).Item("TaxPerc").ToString & ",'" & oRsCol2.Rows(k).Item("Cat2").ToString.Replace("'", "''") & "','" & oRsCol2.Rows(k).Item("Cat4").ToString.Replace("'", "''") & "','" & oRsCol2.Rows(k).Item("Cat3").ToString.Replace("'", "''") & "'"
                                                Try
                                                    CON.ExecuteQry(strqrysplcol2val, False, CurrentTrans, 0)
                                                Catch ex As Exception
                                                    WriteToEventLog("MarginRecalculate Procedure throws error" & ex.Message)
                                                    WriteToEventLog(strqrysplcol2val)
                                                    Throw
                                                End Try
                                            Next k
                                        End If
                                        'resetting margin settings
                                        CON.ExecuteQry("update mmr set mmr.mmr_color_margin = msc_color_margin from med_shade_card inner join med_margin_reset mmr on mmr.mmr_item_name = msc_search_item_name where mmr.mmr_item_code = 1 and msc_mrp > msc_max_rate ", False, CurrentTrans, 0)
                                        ' Runs only when the reset table has rows. Those rows are
                                        ' split into item code 1 and all other codes, and both
                                        ' sets are passed to SetSelPriceFromMRP.
                                        If CON.GetValueFromTbl("select count (*) from med_margin_reset", False, CurrentTrans, 30) > 0 Then
                                            Dim oRs, oRs1 As DataTable 'rows in the Margin reset log
                                            oRs = New DataTable
                                            oRs1 = New DataTable
                                            Dim sqry As String
                                            ' The column aliases are the names the result tables
                                            ' carry into SetSelPriceFromMRP.
                                            sqry = "Select mmr_item_code as [Code],mmr_item_name as Name,round(mmr_sp,2) as [New Selling Price],round(mmr_max_rate,2) as MRP,round(mmr_prevcolor_margin,4) as [Applied Colorant Margin %],mmr_base_margin as [Reseted Colorant Margin %],mmr_col6 as [Company Name],mmr_col2 [Product Name],mmr_col4 [Base] from med_margin_reset"
                                            oRs = CON.GetDataTable(sqry & " where mmr_item_code =1 ", CurrentTrans)
                                            oRs1 = CON.GetDataTable(sqry & " where mmr_item_code <>1", CurrentTrans)
                                            SetSelPriceFromMRP(oRs, oRs1)
                                        End If
                                    End If
                                    ' Nothing above is kept until this Commit, so the success
                                    ' message appears only after every step has finished.
                                    CurrentTrans.Commit()
                                    MessageBox.Show("Colorant Margin update completed...", "Margin Settings", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Catch ex As Exception
                                    ' Any rethrown or direct failure ends here: the transaction is
                                    ' rolled back through CON, the cursor is reset and the dialog
                                    ' is closed.
                                    If CurrentTrans IsNot Nothing Then CON.RollbackTransaction(CurrentTrans)
                                    Me.Cursor = Cursors.Arrow
                                    MsgBox("Update failed", MsgBoxStyle.Critical, "Colourant Margin Settings")
                                    WriteToEventLog("Colourant Margin update " & ex.Message)
                                    ModWndw.Close()
                                Finally
                                    ' Runs on both success and failure, reversing the hiding and
                                    ' disabling done before the transaction began.
                                    ProgBar.Visible = False
                                    UltraLabel1.Visible = True
                                    UltraLabel2.Visible = True
                                    UltraLabel3.Visible = True
                                    UltraLabel4.Visible = True
                                    lblRowNo.Visible = True
                                    cmbenter.Enabled = True
                                    lblcv.Visible = True
                                    lblfnd.Visible = True
                                    lblrep.Visible = True
                                    lblsplpaste.Visible = True
                                End Try
                            End Using
                        Else
                            ModWndw.Controls.Item("txtnewMarPer").Focus()
                            Exit Sub
                        End If
                    ElseIf Trim(ModWndw.Controls.Item("txtnewMarPer").Text) = "" Then
                        ModWndw.Controls.Item("txtnewMarPer").Focus()
                        ' Blank input never reaches the confirmation prompt or the database.
                        MsgBox("Enter new margin %", MsgBoxStyle.Information, "Colourant Margin Settings")
                    End If
                ElseIf btn.Name = "btncancel" Then
                    ModWndw.Close()
                End If

            ElseIf ModWndw.Text = "Replace All" Then
                If btn.Name = "btnreplace" Then
                    If Trim(ModWndw.Controls.Item("txtrep").Text) <> "" Then
                        ' Stores the replace text exactly as typed, unlike Find and Replace below,
                        ' which converts its values with Val.
                        Repstr = ModWndw.Controls.Item("txtrep").Text
                        ModWndw.Close()
                    ElseIf ModWndw.Controls.Item("txtrep").Focus Then
                        MsgBox("Enter replace value", MsgBoxStyle.Information, "Margin Settings")
                    End If
                ElseIf btn.Name = "btncancel" Then
                    ModWndw.Close()
                End If

            ElseIf ModWndw.Text = "Find and Replace" Then
                If btn.Name = "btnreplace" Then
                    If Trim(ModWndw.Controls.Item("txtfind").Text) <> "" And Trim(ModWndw.Controls.Item("txtrep").Text) <> "" Then
                        ' Both values go through Val, so "12.5%" becomes 12.5 and non-numeric text
                        ' becomes 0.
                        FindStr = Val(ModWndw.Controls.Item("txtfind").Text)
                        Repstr = Val(ModWndw.Controls.Item("txtrep").Text)
                        ModWndw.Close()
                    ElseIf Trim(ModWndw.Controls.Item("txtfind").Text) = "" Then
                        ModWndw.Controls.Item("txtfind").Focus()
                        MsgBox("Enter find value", MsgBoxStyle.Information, "Margin Settings")
                    Else
                        ModWndw.Controls.Item("txtrep").Focus()
                        MsgBox("Enter replace value", MsgBoxStyle.Information, "Margin Settings")
                    End If
                ElseIf btn.Name = "btncancel" Then
                    ModWndw.Close()
                End If

            ElseIf ModWndw.Text = "Find Data Field" Then

            ElseIf ModWndw.Text = "Margin Setting : Selling Price > MRP" Then
                ' In this dialog any button simply closes it.
                ModWndw.Close()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            modcommon.WriteToEventLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shared KeyDown handler. Escape closes the first three dialogs. Find Data Field uses Enter
    ''' and Escape to set Col2Focus. The Selling Price &gt; MRP dialog swallows every key.
    ''' </summary>
    Public Sub modwnd_keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If ModWndw.Text = "Colourant Margin Setting" Then
                If e.KeyCode = Keys.Escape Then
                    ModWndw.Close()
                End If

            ElseIf ModWndw.Text = "Replace All" Then
                If e.KeyCode = Keys.Escape Then
                    ModWndw.Close()
                End If
            ElseIf ModWndw.Text = "Find and Replace" Then
                If e.KeyCode = Keys.Escape Then
                    ModWndw.Close()
                End If
            ElseIf ModWndw.Text = "Find Data Field" Then
                If e.KeyCode = Keys.Enter Then
                    ' Assumes this handler is attached only to a TextBox in the Find Data Field
                    ' dialog.
                    Dim txtBox As TextBox = sender
                    Col2Focus = txtBox.Text
                    ModWndw.Close()
                ElseIf e.KeyCode = Keys.Escape Then
                    ' Escape leaves Col2Focus empty, which distinguishes a cancel from an Enter.
                    Col2Focus = ""
                    ModWndw.Close()
                End If
            ElseIf ModWndw.Text = "Margin Setting : Selling Price > MRP" Then
                ' SuppressKeyPress keeps every key in this dialog from reaching the focused
                ' control.
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            modcommon.WriteToEventLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Allows digits, backspace, one '.' and one '-'. Any other typed key is cancelled by replacing
    ''' it with a null character. Only typed keys pass through here.
    ''' </summary>
    Public Sub txtbox_keypress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim txtBox As TextBox = sender
        ' An empty Then branch means the key is accepted. The second test adds only the '-' case,
        ' since the digit and backspace cases were already accepted by the first.
        If IsNumeric(e.KeyChar) Or e.KeyChar = ControlChars.Back Or (e.KeyChar = "."c And Not txtBox.Text.Contains(".")) Then
        ElseIf IsNumeric(e.KeyChar) Or e.KeyChar = ControlChars.Back Or (e.KeyChar = "-"c And Not txtBox.Text.Contains("-")) Then
        Else
            e.KeyChar = ControlChars.NullChar
        End If
    End Sub

    Public Sub txtChange(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim txtBox As TextBox = sender
        ' Example: "100" is cleared, while "99.99" and "-5" stay. Clearing raises TextChanged
        ' again, but Val("") is 0, so it does not loop.
        If Val(txtBox.Text) > 99.99 Then
            MsgBox("Value exceeds the limit!", MsgBoxStyle.Information, "Margin Settings")
            txtBox.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' When a printable key is typed on a cell that is not in edit mode, this enters edit mode and
    ''' makes the key replace the cell's whole text. Cells holding DBNull are left alone.
    ''' </summary>
    Private Sub grditems_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles grditems.KeyPress
        Try
            Dim CurrentGrid As Infragistics.Win.UltraWinGrid.UltraGrid = Nothing
            Dim CurrentCell As Infragistics.Win.UltraWinGrid.UltraGridCell = Nothing

            ' Get the active grid and cell.
            If TypeOf sender Is Infragistics.Win.UltraWinGrid.UltraGrid Then
                CurrentGrid = CType(sender, Infragistics.Win.UltraWinGrid.UltraGrid)
            End If

            If CurrentGrid IsNot Nothing Then
                CurrentCell = CurrentGrid.ActiveCell
            End If
            If CurrentCell Is Nothing Then Exit Sub
            ' Cells holding DBNull exit before edit mode is attempted, so typing on them gets the
            ' grid's normal handling.
            If IsDBNull(CurrentCell.Value) Then Exit Sub
            If CurrentCell IsNot Nothing Then
                ' Check current cell is not in edit mode and is cell upodate can happen 
                ' and the key pressed is not a control character.
                If Not CurrentCell.IsInEditMode _
                    AndAlso CurrentCell.CanEnterEditMode _
                    AndAlso Not Char.IsControl(e.KeyChar) Then
                    ' Enter edit mode. 
                    CurrentGrid.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.EnterEditMode)
                    Dim cellEditor As Infragistics.Win.EmbeddableEditorBase
                    ' Ensure the cell is in edit mode and its editor is of 
                    ' text box type.
                    If CurrentCell Is CurrentGrid.ActiveCell AndAlso _
                       CurrentCell.IsInEditMode Then
                        ' Get the reference to the editor.
                        cellEditor = grditems.ActiveCell.EditorResolved
                        ' Editors without selectable text are left in edit mode without any text
                        ' being replaced.
                        If cellEditor.SupportsSelectableText Then
                            ' Select the entire text being displayed in the editor.
                            cellEditor.SelectionStart = 0
                            ' Selecting from 0 to TextLength covers the whole displayed value, so
                            ' the next assignment replaces all of it.
                            cellEditor.SelectionLength = cellEditor.TextLength
                            If TypeOf cellEditor Is Infragistics.Win.EditorWithMask Then
                                ' Clear the text in the editor.
                                cellEditor.SelectedText = String.Empty
                            Else
                                ' Replace the text in the editor with the 
                                ' character that user keeps in keyevent.
                                cellEditor.SelectedText = New String(e.KeyChar, 1)
                                ' Marking the key handled stops it from being processed further,
                                ' since it has already been written into the editor.
                                e.Handled = True
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure in this handler is shown and logged, and is not passed on to the grid.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            modcommon.WriteToEventLog(ex.Message)
        End Try
    End Sub

End Class
