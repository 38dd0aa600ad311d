' Event handlers for the margin-setting form's buttons. Saving counts the edited cells by their
' colours, asks for confirmation, and then, in one transaction, sends each entry of hshRowCol to
' the MarginUpdate procedure and writes a log row. If any item or shade card has an MRP above its
' max rate, it runs the reset and recalculate procedures and shows their results in a modal window
' built by SetSelPriceFromMRP before committing. The other buttons reload the grid or toggle
' between all rows and only the edited rows. The handlers share three conventions: a LavenderBlush
' row back colour marks an edited row, btnModifed's caption holds the toggle state, and
' EnableDisableControls is called in pairs around each operation.
Imports Infragistics.Win.UltraWinGrid

Partial Public Class frmMarginSetting
    Inherits System.Windows.Forms.Form

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Try
            WriteToEventLog("Priceupdate process started...")
            EnableDisableControls()
            Dim Qty As String
            Dim ItemCode As String
            Dim BatchCode As String
            Dim Sqlstr As String = ""
            Dim colidx As Integer
            Dim ModifiedRowcount As Integer
            Dim rowcount As Integer
            Dim logtime As DateTime
            ModifiedRowcount = 0
            Dim row As UltraGridRow
            Dim RowEnum As RowEnumerator = grditems.Rows.GetEnumerator()
            While RowEnum.MoveNext
                row = RowEnum.Current()
                ' Only rows marked LavenderBlush are counted. Within them, a cell counts when it
                ' is in column 3 or later, has a Blue fore colour and sits in a visible column.
                ' For example, a marked row with two blue visible cells and one blue cell in a
                ' hidden column adds 2.
                If row.Appearance.BackColor = Color.LavenderBlush Then
                    For colidx = 3 To row.Cells.Count - 1
                        If row.Cells(colidx).Appearance.ForeColor = System.Drawing.Color.Blue And row.Cells(colidx).Column.Hidden = False Then ModifiedRowcount += 1
                    Next
                End If
            End While
            ' Returning here, or on No, happens before the inner Try, whose Finally block would
            ' enable the controls again, so these paths enable them themselves.
            If ModifiedRowcount = 0 Then
                MsgBox("Nothing to update!         ", MsgBoxStyle.Information, "Margin Settings")
                EnableDisableControls()
                Exit Sub
            End If
            If Windows.Forms.DialogResult.Yes <> MessageBox.Show(ModifiedRowcount & " cells has been modified." & vbCrLf & "Do you wish to save changes? ", "Margin Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) Then
                EnableDisableControls()
                grditems.Focus()
                Exit Sub
            End If
            ' The caption reads "Show all - F7" while only the edited rows are shown. Calling the
            ' toggle handler unhides the other rows, and clearing the filters then puts the whole
            ' grid back in view before saving.
            If btnModifed.Text = "Show all - F7" Then
                btnModifed_Click(sender, e)
            End If
            grditems.Rows.ColumnFilters.ClearAllFilters()

            ' The time is taken on the client before any save work, so the log row's start time
            ' covers the whole save.
            logtime = Now()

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
            ProgBar.Location = New Point(10, 35)
            ProgBar.Appearance.BackColor = Color.WhiteSmoke
            ProgBar.Appearance.ForeColor = Color.Red
            ProgBar.FillAppearance.BackColor = Color.Green
            ProgBar.FillAppearance.ForeColor = Color.White
            ' Minimum and the starting Value are both 1, and Maximum is one above the edited-cell
            ' count. Each saved entry then advances the bar by one, so N entries move it from 1 to
            ' N+1.
            ProgBar.Minimum = 1
            ProgBar.Maximum = ModifiedRowcount + 1
            ProgBar.Step = 1
            ProgBar.Style = Infragistics.Win.UltraWinProgressBar.ProgressBarStyle.Continuous
            ProgBar.UseOsThemes = Infragistics.Win.DefaultableBoolean.False

            ProgBar.SegmentWidth = 10
            ProgBar.Value = ProgBar.Step

            Me.Cursor = Cursors.WaitCursor
            WriteToEventLog("SQL Transaction  : Begin started")
            Using cmd As Object = CON.BeginTransaction()
                Try
                    Dim HshValue As Object
                    ' ColName is a field rather than a local, and it is cleared so it holds no
                    ' earlier column name.
                    ColName = ""
                    For Each HshValue In hshRowCol.Values
                        ProgBar.Value = ProgBar.Value + 1
                        Application.DoEvents()
                        ' Each hshRowCol value is read as "row.column". For example, "12.5" gives
                        ' grid row 12 and band column 5. Columns 0 to 2 of that row supply the
                        ' item code, batch and quantity passed with the column name.
                        Dim S As String = HshValue.ToString
                        Dim CharArry() As Char = {"."c}
                        Dim arString() As String = S.Split(CharArry)
                        rowcount = arString(0)
                        colidx = arString(1)
                        ColName = grditems.DisplayLayout.Bands(0).Columns(colidx).ToString
                        ItemCode = grditems.Rows(rowcount).Cells(0).Value.ToString
                        BatchCode = grditems.Rows(rowcount).Cells(1).Value.ToString
                        Qty = grditems.Rows(rowcount).Cells(2).Value.ToString


                        Try
                            ' Text arguments have their single quotes doubled before they are
                            ' embedded. The new cell value is formatted with the invariant
                            ' culture, so a value entered as 12,5 under a comma-decimal culture is
                            ' sent as 12.5. The last two arguments are always 0,0.
                            CON.ExecuteQry("MarginUpdate '" & Replace(ItemCode, "'", "''") & "','" & Replace(BatchCode, "'", "''") & "','" & Replace(Qty, "'", "''") & "','" & Replace(ColName, "'", "''") & "'," & Convert.ToDecimal(grditems.Rows(rowcount).Cells(ColName).Value).ToString(System.Globalization.CultureInfo.InvariantCulture) & " ," & "0,0 ", False, cmd, 0)
                        Catch ex As Exception
                            WriteToEventLog("MarginUpdate Procedure throws error" & ex.Message)
                            ' The logged statement holds the raw values, without the quote
                            ' doubling or the invariant formatting used in the call itself.
                            WriteToEventLog("MarginUpdate '" & ItemCode & "','" & BatchCode & "','" & Qty & "','" & ColName & "'," & grditems.Rows(rowcount).Cells(ColName).Value & " ," & "0,0 ")
                            ' Rethrowing sends the error to the Catch block below, which rolls
                            ' back the whole transaction.
                            Throw
                        End Try
                    Next

                    WriteToEventLog("MarginUpdate completed... ")
                    ' This non-empty marker makes the check after Commit ask about exiting. The
                    ' loops further down only reassign Sqlstr to non-empty text, so after a
                    ' successful commit the prompt is always shown.
                    Sqlstr = "test"

                    ' The start time comes from the client clock, taken before saving, and is
                    ' sent as ISO 8601 ("s"), which the server reads the same whatever its date
                    ' format; the end time comes from the server's getdate(). The row total is
                    ' the number of hshRowCol entries.
                    CON.ExecuteQry("insert into Med_Margin_log(MML_Start_Time ,MML_End_Time ,MML_Tot_Rows ,MML_EMP_ID ) values('" & logtime.ToString("s") & "',getdate()," & hshRowCol.Count & "," & EmpID & " )", False, cmd, 0)
                    ProgBar.Visible = False
                    Dim cntMRP_lessSellprice As Integer = 0
                    Dim cntShades_SelPlessMrp As Integer = 0
                    ' Both counts are read inside the same transaction, so they see the margins
                    ' just written. Recalculation runs when either table has any row whose MRP
                    ' column exceeds its max rate column.
                    cntMRP_lessSellprice = CON.GetValueFromTbl("Select count(mih_item_code) from med_item_hdr where mih_mrp > mih_max_rate", False, cmd, 30)
                    cntShades_SelPlessMrp = CON.GetValueFromTbl("Select count(MSC_PARENT_ITEM_CODE) from med_shade_card where msc_mrp > msc_max_rate", False, cmd, 30)
                    If (cntMRP_lessSellprice > 0 Or cntShades_SelPlessMrp > 0) Then
                        ' These three procedures are called in this order, each with 0, inside the
                        ' open transaction.
                        CON.ExecuteQry("InsertMarginResetItem 0", False, cmd, 0)
                        CON.ExecuteQry("InsertMarginReset 0", False, cmd, 0)
                        CON.ExecuteQry("MarginRecalculateItem 0", False, cmd, 0)
                        ProgBar.Visible = True
                        ProgBar.Minimum = 1
                        ProgBar.Value = ProgBar.Step
                        Dim r As Integer
                        ' Returns one row per item with a code from 2 to 500000, ordered by tax
                        ' rate. The category joins are left joins, so a missing category gives
                        ' DBNull, whose ToString is an empty string. The tax join is inner, so
                        ' items without a matching tax code are left out.
                        Dim sql As String = "select mtm_tngst_rate TaxPerc,C2.MCD_CAT_NAME Cat2,C4.MCD_CAT_NAME Cat4,C3.MCD_CAT_NAME Cat3 FROM MED_ITEM_HDR with (nolock) "
                        sql = sql & "LEFT JOIN MED_CATEGORY_DTL C2 ON C2.MCD_CAT_CODE = MIH_CATEGORY_2 AND C2.MCD_CAT_ANAME = 'MIH_CATEGORY_2' "
                        sql = sql & "LEFT JOIN MED_CATEGORY_DTL C4 ON C4.MCD_CAT_CODE = MIH_CATEGORY_4 AND C4.MCD_CAT_ANAME = 'MIH_CATEGORY_4' "
                        sql = sql & "LEFT JOIN MED_CATEGORY_DTL C3 ON C3.MCD_CAT_CODE = MIH_CATEGORY_3 AND C3.MCD_CAT_ANAME = 'MIH_CATEGORY_3' "
                        sql = sql & "inner join med_tax_mast on mtm_tax_code = MIH_SALETAX_CODE where MIH_ITEM_CODE BETWEEN 2 AND 500000 order by mtm_tngst_rate"
                        Dim dtTax As DataTable = CON.GetDataTable(sql, cmd)
                        If dtTax.Rows.Count > 0 Then
                            ' The bar is reused on the same scale: Value restarts at 1 and Maximum
                            ' is one above the number of item rows.
                            ProgBar.Maximum = dtTax.Rows.Count + 1
                            For r = 0 To dtTax.Rows.Count - 1
                                ' One MarginRecalculate call is made per item row, not per
                                ' distinct combination. Items sharing a tax rate and categories
                                ' therefore send the same call more than once. Category names have
                                ' their quotes doubled, and the tax rate is passed as its string
                                ' form.
                                Sqlstr = "MarginRecalculate 0," & dtTax.Rows(r)("TaxPerc").ToString & ",'" & Replace(dtTax.Rows(r)("Cat2").ToString, "'", "''") & "','" & Replace(dtTax.Rows(r)("Cat4").ToString, "'", "''") & "','" & Replace(dtTax.Rows(r)("Cat3").ToString, "'", "''") & "'"
                                Try
                                    CON.ExecuteQry(Sqlstr, False, cmd, 0)
                                Catch ex As Exception
                                    WriteToEventLog("MarginRecalculate Procedure throws error" & ex.Message)
                                    WriteToEventLog(Sqlstr)
                                    ' As with MarginUpdate, rethrowing rolls back everything done
                                    ' so far, the margin updates and the log row included.
                                    Throw
                                End Try
                                ProgBar.Value = ProgBar.Value + 1
                                Application.DoEvents()
                            Next
                        End If

                        ' Reset rows with item code 1 are shade rows, matching the DTShade and
                        ' DTFactory split below. They take the base margin from the shade card
                        ' with the same search name.
                        CON.ExecuteQry("update mmr set mmr.mmr_base_margin = msc_base_margin from med_shade_card inner join med_margin_reset mmr on mmr.mmr_item_name = msc_search_item_name where mmr.mmr_item_code = 1 and msc_mrp > msc_max_rate ", False, cmd, 0)

                        ProgBar.Visible = False

                        ' The result window opens only when the reset table has any rows. Its rows
                        ' are split on item code: code 1 goes to the Shades tab and every other
                        ' code goes to the Factory tab.
                        If CON.GetValueFromTbl("select count (*) from med_margin_reset", False, cmd, 30) > 0 Then
                            Dim DTShade As DataTable = New DataTable
                            Dim DTFactory As DataTable = New DataTable
                            Sqlstr = "Select mmr_item_code as [Code],mmr_item_name as Name,round(mmr_sp,2) as [New Selling Price],round(mmr_max_rate,2) as MRP,round(mmr_prev_base_margin,4) as [Applied Base Margin %], mmr_base_margin as [Reseted Base Margin %],mmr_col6 as [Company Name],mmr_col2 [Product Name],mmr_col4 [Base] from med_margin_reset"

                            DTShade = CON.GetDataTable(Sqlstr & " where mmr_item_code =1 ", cmd)
                            DTFactory = CON.GetDataTable(Sqlstr & " where mmr_item_code <>1", cmd)
                            ' SetSelPriceFromMRP waits in ShowDialog, so the Commit below runs
                            ' only after that window closes. Until then the transaction stays
                            ' open.
                            SetSelPriceFromMRP(DTShade, DTFactory)
                        End If
                    End If
                    ' Commit is reached only if every call above succeeded. Errors inside
                    ' SetSelPriceFromMRP are caught there and do not stop it.
                    cmd.Commit()
                    WriteToEventLog("SQL Transaction : comitTran")
                    If Sqlstr <> "" Then
                        ' Yes closes the form. No drops the grid's data source and reloads it, so
                        ' the saved values and fresh colours are shown.
                        If Windows.Forms.DialogResult.Yes = MessageBox.Show(" Do you want to exit?", "Margin Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) Then
                            Me.Close()
                        Else
                            grditems.DataSource = Nothing
                            Loaddata()
                            cmbenter.SelectedIndex = 0
                        End If
                    End If
                Catch ex As Exception
                    ' Every error, a failed procedure call included, ends here and undoes every
                    ' edit and the log row.
                    If Not cmd Is Nothing Then CON.RollbackTransaction(cmd)
                    MsgBox("Save Failed" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Margin Settings")
                    WriteToEventLog("Save Failed" & vbCrLf & ex.Message)
                Finally
                    ' This second call pairs with the one at the start of the handler. The labels
                    ' hidden before saving are shown again, and the toggle caption is reset
                    ' because saving may have switched to showing all rows.
                    EnableDisableControls()
                    ProgBar.Visible = False
                    lblRowNo.Visible = True
                    lblcv.Visible = True
                    lblfnd.Visible = True
                    lblrep.Visible = True
                    UltraLabel1.Visible = True
                    UltraLabel2.Visible = True
                    UltraLabel3.Visible = True
                    UltraLabel4.Visible = True
                    cmbenter.Enabled = True
                    lblsplpaste.Visible = True
                    cmbenter.SelectedIndex = 0
                    btnModifed.Text = "Show modified - F7"
                    Me.Cursor = Cursors.Default
                    grditems.Focus()
                End Try
            End Using
        Catch ex As Exception
            ' Reached when the transaction cannot start or roll back; the controls disabled at the
            ' start are enabled again unless the Finally block above already did.
            If btnUpdate.Enabled = False Then EnableDisableControls()
            MsgBox("Save Failed" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog("Save Failed" & vbCrLf & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a modal window in code and stores it in the field ModWndw. The window is 200 pixels
    ''' narrower and shorter than the primary screen and has no title-bar buttons. Its KeyPreview
    ''' setting lets modwnd_keydown see keys before the child controls do. A red banner sits on top,
    ''' tabs holding DTShade and DTFactory are below it, and a Next button handled by btn_clik is at
    ''' the bottom.
    ''' </summary>
    Public Sub SetSelPriceFromMRP(ByVal DTShade As DataTable, ByVal DTFactory As DataTable)
        Try
            Dim Btnnext As Button
            Dim GrdShade As UltraGrid
            Dim grdfactory As UltraGrid
            Dim lblAbovelabel As Label
            Dim tc As TabControl
            ModWndw = New Form
            ModWndw.StartPosition = FormStartPosition.CenterScreen
            ModWndw.MaximizeBox = False
            ModWndw.MinimizeBox = False
            ModWndw.Size = New Size(Screen.PrimaryScreen.Bounds.Width - 200, Screen.PrimaryScreen.Bounds.Height - 200)
            ModWndw.ControlBox = False
            ModWndw.KeyPreview = True
            ModWndw.StartPosition = FormStartPosition.CenterScreen
            ModWndw.FormBorderStyle = FormBorderStyle.FixedSingle
            ModWndw.Text = "Margin Setting : Selling Price > MRP"
            AddHandler ModWndw.KeyDown, AddressOf modwnd_keydown
            lblAbovelabel = New Label
            lblAbovelabel.Dock = DockStyle.Top
            lblAbovelabel.Height = 25
            lblAbovelabel.BorderStyle = BorderStyle.FixedSingle
            lblAbovelabel.BackColor = Color.Red
            lblAbovelabel.ForeColor = Color.White
            lblAbovelabel.TextAlign = ContentAlignment.MiddleLeft
            lblAbovelabel.Text = "Below items having selling price more than MRP due to higher margin.Hit next button to reset selling price equal to MRP"
            lblAbovelabel.Font = New Font("Verdana", 8.5, FontStyle.Bold)
            ModWndw.Controls.Add(lblAbovelabel)
            GrdShade = New UltraGrid
            grdfactory = New UltraGrid
            tc = New TabControl
            ' The tab control starts at 26, just under the 25-pixel banner, and is 80 pixels
            ' shorter than the window to leave room for the button. For example, a 1080-pixel-high
            ' screen gives an 880-pixel window and an 800-pixel tab control.
            tc.SetBounds(0, 26, lblAbovelabel.Width, ModWndw.Height - 80)
            ' The numbers become the tab captions and are replaced just below. The 50 spaces on
            ' each side of a title make the two tabs wide.
            tc.TabPages.Add(0)
            tc.TabPages.Add(1)
            tc.TabPages(0).Text = Space(50) & "Shades" & Space(50)
            tc.TabPages(1).Text = Space(50) & "Factory" & Space(50)
            tc.TabPages(0).Controls.Add(GrdShade)
            tc.TabPages(1).Controls.Add(grdfactory)
            ModWndw.Controls.Add(tc)
            GrdShade.DataSource = DTShade
            ' The layout is reset after binding, so the two-line headers, column autosizing and
            ' cell-select clicking below are applied to default settings. The empty context menu
            ' stops the grid from offering its default right-click menu.
            GrdShade.DisplayLayout.Reset()
            GrdShade.ContextMenu = New Windows.Forms.ContextMenu
            GrdShade.Dock = Windows.Forms.DockStyle.Fill
            GrdShade.DisplayLayout.Bands(0).ColHeaderLines = 2
            GrdShade.DisplayLayout.PerformAutoResizeColumns(False, Infragistics.Win.UltraWinGrid.PerformAutoSizeType.VisibleRows)


            GrdShade.DisplayLayout.Scrollbars = Infragistics.Win.UltraWinGrid.Scrollbars.Both
            GrdShade.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.CellSelect
            grdfactory.DataSource = DTFactory
            grdfactory.DisplayLayout.Reset()
            grdfactory.ContextMenu = New Windows.Forms.ContextMenu
            grdfactory.Dock = Windows.Forms.DockStyle.Fill
            grdfactory.DisplayLayout.Bands(0).ColHeaderLines = 2
            grdfactory.DisplayLayout.PerformAutoResizeColumns(False, Infragistics.Win.UltraWinGrid.PerformAutoSizeType.VisibleRows)
            grdfactory.DisplayLayout.Scrollbars = Infragistics.Win.UltraWinGrid.Scrollbars.Both
            grdfactory.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.CellSelect

            Btnnext = New Button
            ' The button's left edge is 25 pixels left of the window's centre, and it is 75 pixels
            ' wide. For example, a 1720-pixel-wide window puts it at x 835, just below the tab
            ' control.
            Btnnext.SetBounds(((ModWndw.Width / 2) - 25), (tc.Top + tc.Height) + 3, 75, 25)
            Btnnext.Font = New Font("Verdana", 8.5, FontStyle.Bold)
            Btnnext.Text = "Next"
            AddHandler Btnnext.Click, AddressOf btn_clik
            ModWndw.Controls.Add(Btnnext)
            ' ShowDialog blocks the caller until the window is closed.
            ModWndw.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog("SetSelPriceFrom MRRP" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes the grid after confirmation, warning that edits will be lost when any row is
    ''' marked LavenderBlush.
    ''' </summary>
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Try
            ' The call here and the one in Finally form a pair. Exiting on No still runs Finally,
            ' so the controls are restored on every path.
            EnableDisableControls()
            Dim msg As String
            msg = "Do wish to refresh ?                "
            Dim row As UltraGridRow
            Dim cnt As Integer = 0
            Dim RowEnum As RowEnumerator = grditems.Rows.GetEnumerator()
            While RowEnum.MoveNext
                row = RowEnum.Current()
                If row.Appearance.BackColor = Color.LavenderBlush Then cnt += 1
            End While
            If cnt > 0 Then msg = "Your changes will be ignored! wish to continue refreshing ?"
            If Windows.Forms.DialogResult.Yes <> MessageBox.Show(msg, "Margin Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) Then Exit Sub
            btnModifed.Text = "Show modified - F7"
            ' The data source is cleared before Loaddata, so the grid is rebuilt rather than
            ' merged with the old rows.
            grditems.DataSource = Nothing
            Loaddata()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        Finally
            EnableDisableControls()
            grditems.Focus()
        End Try
    End Sub
    ''' <summary>
    ''' Toggles between all rows and edited rows, using the button caption as the state. Filters are
    ''' cleared first on every toggle, so a filtered view never survives the switch.
    ''' </summary>
    Private Sub btnModifed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnModifed.Click
        Dim row As UltraGridRow
        Dim Rowenum As RowEnumerator
        Try
            grditems.Rows.ColumnFilters.ClearAllFilters()
            If btnModifed.Text = "Show modified - F7" Then
                ' An empty grid leaves the caption unchanged, so the next press still tries to
                ' show the edited rows.
                If grditems.Rows.Count > 0 Then
                    btnModifed.Text = "Show all - F7"
                    Rowenum = grditems.Rows.GetEnumerator()
                    While Rowenum.MoveNext
                        row = Rowenum.Current()
                        ' Rows marked LavenderBlush are never hidden or unhidden here. Only the
                        ' unmarked rows are switched.
                        If row.Appearance.BackColor <> Color.LavenderBlush Then row.Hidden = True
                    End While
                End If
            Else
                btnModifed.Text = "Show modified - F7"
                If grditems.Rows.Count > 0 Then
                    btnModifed.Text = "Show modified - F7"
                    Rowenum = grditems.Rows.GetEnumerator()
                    While Rowenum.MoveNext
                        row = Rowenum.Current()
                        If row.Appearance.BackColor <> Color.LavenderBlush Then row.Hidden = False
                    End While
                End If
            End If
            grditems.Focus()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
            grditems.Focus()
        End Try
    End Sub
End Class
