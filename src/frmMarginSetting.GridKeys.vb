' Handles key presses in the margin grid, turning them into cell movement and bulk edits of
' numeric cells. Enter and Tab move the cursor down or right depending on cmbenter. Ctrl+C and
' Ctrl+V copy one value through the form-level PasteVlaue into selected cells, a whole filtered
' column, or the active cell. Ctrl+F, Ctrl+H, Ctrl+Shift+H and Ctrl+F1 build small modal dialogs
' at run time and wire them to the form's handlers; the code then reads shared fields such as
' Col2Focus, FindStr and Repstr once ShowDialog returns. Ctrl+N and Ctrl+P walk visible column
' positions through hshColVsPos. Each bulk write sits between EnableDisableControls calls and a
' BeginUpdate/EndUpdate pair with IsPasting raised, and the Catch block undoes these if a write
' throws.
Imports Infragistics.Win.UltraWinEditors
Imports System.Data.SqlClient
Imports Infragistics.Win.UltraWinGrid
Imports Microsoft.Win32
Imports Infragistics.Win
Partial Public Class frmMarginSetting
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only branches that set e.SuppressKeyPress or e.Handled stop the grid from applying the key
    ''' itself. Any other key, or a branch that sets neither, still gets the grid's normal handling.
    ''' </summary>
    Private Sub grditems_KeyDown(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.KeyEventArgs) Handles grditems.KeyDown
        Try
            Dim i As Integer
            Dim k As Integer
            Dim Row As UltraGridRow
            Dim rw As Integer
            Dim Col2 As Integer
            Dim LastVisRw As Integer
            Dim x As Integer
            ' Every branch below reads the active cell, so a key pressed with no active cell is
            ' left to the grid.
            If grditems.ActiveCell Is Nothing Then Return
            ' Enter and Tab share one path. In cmbenter, index 0 moves down the column and index 1
            ' moves right to the next cell.
            If (e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Tab) Then
                If cmbenter.SelectedIndex = 0 Then
                    ' The button caption decides how the last row is found: with one caption the
                    ' rows are scanned for Hidden, with the other the filtered-in row list is
                    ' used.
                    If btnModifed.Text = "Show all - F7" Then
                        ' An index of -1 means the active row is not a regular data row, so there
                        ' is no cell below it and the key advances to the next cell instead.
                        If grditems.ActiveRow.Index = -1 Then
                            grditems.PerformAction(UltraGridAction.NextCell)
                            Return
                        End If
                        ' Keeps the index of the last row that is not hidden. For example, with
                        ' rows 0 to 9 where 8 and 9 are hidden, LastVisRw ends as 7. If every row
                        ' is hidden it stays 0.
                        For Each Row In grditems.Rows
                            If Row.Hidden = False Then
                                LastVisRw = Row.Index
                            End If
                        Next
                        ' On the last visible row BelowCell has nowhere to go, so the cursor moves
                        ' right instead. With LastVisRw 7, Enter on row 7 moves to the next cell
                        ' and Enter on row 5 moves down.
                        If LastVisRw = grditems.ActiveCell.Row.Index Then
                            grditems.PerformAction(UltraGridAction.NextCell)
                            e.SuppressKeyPress = True
                            Return
                        Else
                            grditems.PerformAction(UltraGridAction.BelowCell)
                        End If
                    ElseIf btnModifed.Text = "Show modified - F7" Then

                        If grditems.ActiveRow.Index = -1 Then
                            grditems.PerformAction(UltraGridAction.NextCell)
                            e.SuppressKeyPress = True
                            Return
                        End If

                        ' The last row here is the final entry among the filtered-in, non-group-by
                        ' rows, so the column filter, not the Hidden flag, decides where downward
                        ' movement stops.
                        If grditems.ActiveCell.Row.Index = _
                            grditems.Rows.GetFilteredInNonGroupByRows.Item( _
                            grditems.Rows.FilteredInNonGroupByRowCount - 1).Index Then
                            grditems.PerformAction(UltraGridAction.NextCell)
                            e.SuppressKeyPress = True
                            Return
                        Else
                            grditems.PerformAction(UltraGridAction.BelowCell)
                        End If
                    End If
                ElseIf cmbenter.SelectedIndex = 1 Then
                    grditems.PerformAction(UltraGridAction.NextCell)
                End If
                ' Suppressing the key keeps the grid from adding its own Enter or Tab movement to
                ' the move made above.
                e.SuppressKeyPress = True
                Return
            End If

            ' Ctrl+C acts only on columns past index 2, and only on non-null, non-string values.
            ' String columns get the key suppressed and nothing is stored.
            If e.Control And e.KeyCode = Keys.C And grditems.ActiveCell Is Nothing = False And _
                    grditems.ActiveCell.Column.Index > 2 Then
                If IsDBNull(grditems.ActiveCell.Value) Then Return
                If IsDBNull(grditems.ActiveCell.Value) Or _
                          grditems.ActiveCell.Column.DataType.ToString = "System.String" Then
                    e.SuppressKeyPress = True
                    Return
                End If
                ' ColName and PasteVlaue keep the source column and the cell's displayed text for
                ' a later Ctrl+V. The key is not suppressed here, so the grid still sees Ctrl+C.
                ColName = Trim(grditems.ActiveCell.Column.ToString)
                If IsDBNull(grditems.ActiveCell) Then
                    e.SuppressKeyPress = True
                Else
                    PasteVlaue = grditems.ActiveCell.Text
                End If

            ElseIf e.Control And e.KeyCode = Keys.V And grditems.ActiveCell Is Nothing = False And _
                 grditems.ActiveCell.Column.Index > 2 Then
                ' An empty stored value becomes 0, so pasting before any copy writes zeros.
                If Trim(PasteVlaue) = "" Then PasteVlaue = 0
                ' There are three paste modes: several selected cells all get the value,
                ' Shift+Ctrl+V fills the active column in every filtered-in row, and otherwise
                ' only the active cell changes.
                If grditems.Selected.Cells.Count > 1 Then
                    EnableDisableControls()

                    ' BeginUpdate defers painting while the loop writes. If a write throws, the
                    ' Catch block clears IsPasting and ends the update.
                    grditems.BeginUpdate()
                    IsPasting = True
                    For i = 0 To grditems.Selected.Cells.Count - 1
                        ' Null cells are skipped, so a paste never gives a value to a cell that
                        ' had none. Val turns the text into a number: "12.5" gives 12.5 and "abc"
                        ' gives 0.
                        If IsDBNull(grditems.Selected.Cells(i).Value) = False Then
                            grditems.Selected.Cells(i).Value = Val(PasteVlaue)
                        End If
                    Next
                    IsPasting = False
                    grditems.UpdateData()
                    grditems.EndUpdate()
                    EnableDisableControls()
                    ' After the bulk write the selection is cleared and the active cell is
                    ' reselected, leaving one highlighted cell with focus back in the grid.
                    grditems.Selected.Cells.Clear()
                    grditems.ActiveCell.Activate()
                    grditems.ActiveCell.Selected = True
                    grditems.Focus()
                    Return
                ElseIf e.Shift Then
                    EnableDisableControls()
                    grditems.BeginUpdate()
                    IsPasting = True
                    ' Walks the filtered-in rows by position k and maps each one to its row index
                    ' i, so rows removed by the filter are not touched. Hidden rows and null cells
                    ' in the active column are skipped as well.
                    For k = 0 To grditems.Rows.FilteredInNonGroupByRowCount - 1
                        i = grditems.Rows.GetFilteredInNonGroupByRows.Item(k).Index
                        If IsDBNull(grditems.Rows(i).Cells(grditems.ActiveCell.Column).Value) = False And _
                        grditems.Rows(i).Hidden = False Then
                            ' Unlike the other two modes, this one writes the raw PasteVlaue text
                            ' rather than its Val result.
                            grditems.Rows(i).Cells(grditems.ActiveCell.Column.ToString()).SetValue(PasteVlaue, False)
                        End If
                    Next
                    IsPasting = False
                    grditems.UpdateData()
                    grditems.EndUpdate()
                    EnableDisableControls()
                    grditems.Selected.Cells.Clear()
                    grditems.ActiveCell.Activate()
                    grditems.ActiveCell.Selected = True
                    grditems.Focus()
                    Return
                Else
                    ' A null active cell stays null. Otherwise UpdateData commits the single new
                    ' value at once.
                    If IsDBNull(grditems.ActiveCell.Value) = False Then
                        grditems.ActiveCell.Value = Val(PasteVlaue)
                        grditems.UpdateData()
                    End If
                End If
            ElseIf e.Control And e.KeyCode = Keys.Z Then
                ' Ctrl+Z acts only on a non-null cell that is not being edited and whose text is
                ' blue. It puts back the value held in the cell's Tag and then clears the Tag.
                If IsDBNull(grditems.ActiveCell.Value) Then Exit Sub
                If grditems.ActiveCell.IsInEditMode = False And _
                grditems.ActiveCell.Appearance.ForeColor = Color.Blue Then
                    grditems.ActiveCell.Value = grditems.ActiveCell.Tag
                    grditems.ActiveCell.Tag = Nothing
                    grditems.UpdateData()
                    Return
                End If
            ElseIf e.KeyCode = Keys.F2 Then
                If grditems.ActiveCell Is Nothing = False Then
                    ' F2 enters edit mode with the caret after the existing text, both for rows
                    ' with index -1 and for non-null decimal cells in any row. The key is marked
                    ' handled whenever a cell is active, even if no edit mode starts.
                    If grditems.ActiveRow.Index = -1 Then
                        grditems.PerformAction(UltraGridAction.EnterEditMode)
                        grditems.ActiveCell.SelStart = grditems.ActiveCell.Text.Length
                    End If
                    If IsDBNull(grditems.ActiveCell.Value) = False And _
                             grditems.ActiveCell.Column.DataType.ToString = "System.Decimal" Then
                        grditems.PerformAction(UltraGridAction.EnterEditMode)
                        grditems.ActiveCell.SelStart = grditems.ActiveCell.Text.Length
                    End If
                    e.Handled = True
                    Exit Sub
                End If
            ElseIf e.KeyCode = Keys.Delete Then
                If grditems.ActiveCell Is Nothing = False Then

                    ' Delete on a non-null decimal cell outside edit mode enters edit mode,
                    ' selects all of the editor's text, and replaces it: with an empty string for
                    ' a masked editor, or with a single "." for any other editor.
                    If IsDBNull(grditems.ActiveCell.Value) = False AndAlso _
                    grditems.ActiveCell.Column.DataType.ToString = "System.Decimal" _
                    AndAlso grditems.ActiveCell.IsInEditMode = False Then

                        grditems.PerformAction(UltraGridAction.EnterEditMode)
                        Dim EmbeddableEditorBase As Infragistics.Win.EmbeddableEditorBase
                        EmbeddableEditorBase = grditems.ActiveCell.EditorResolved
                        ' Only an editor with selectable text has its text replaced. Otherwise the
                        ' cell is simply left in edit mode.
                        If EmbeddableEditorBase.SupportsSelectableText Then
                            EmbeddableEditorBase.SelectionStart = 0
                            EmbeddableEditorBase.SelectionLength = EmbeddableEditorBase.TextLength
                            If TypeOf EmbeddableEditorBase Is Infragistics.Win.EditorWithMask Then
                                EmbeddableEditorBase.SelectedText = String.Empty
                            Else
                                EmbeddableEditorBase.SelectedText = New String(".", 1)
                                ' Only the non-masked branch marks the key as handled.
                                e.Handled = True
                            End If
                        End If
                    End If

                    Exit Sub
                End If
            ElseIf e.KeyCode = Keys.Back Then
                If grditems.ActiveCell Is Nothing = False Then
                    If IsDBNull(grditems.ActiveCell.Value) = False AndAlso _
                     grditems.ActiveCell.Column.DataType.ToString = "System.Decimal" AndAlso _
                     grditems.ActiveCell.IsInEditMode = False Then
                        ' Backspace enters edit mode, puts the caret after the last character and
                        ' queues a Backspace keystroke with SendKeys, so "12.50" becomes "12.5".
                        ' The original key is marked handled so the deletion happens only once.
                        grditems.PerformAction(UltraGridAction.EnterEditMode)
                        grditems.ActiveCell.SelStart = grditems.ActiveCell.Text.Length
                        SendKeys.Send("{BACKSPACE}")
                        e.Handled = True
                    End If
                    Exit Sub
                End If
            ElseIf e.Control And e.KeyCode = Keys.F Then
                ' Ctrl+F builds a small dialog with no control box. Its text box autocompletes
                ' from both the string form and the header caption of each column in the first
                ' row, skipping names that contain "[hidden]".
                ModWndw = New Form
                ModWndw.StartPosition = FormStartPosition.CenterScreen
                ModWndw.FormBorderStyle = FormBorderStyle.FixedSingle
                ModWndw.ControlBox = False
                ModWndw.Size = New Size(300, 50)
                ModWndw.Text = "Find Data Field"
                Dim txt As New TextBox
                txt.Size = New Size(300, 50)
                txt.AutoCompleteMode = AutoCompleteMode.SuggestAppend
                txt.AutoCompleteSource = AutoCompleteSource.CustomSource
                For Each cell As UltraGridCell In grditems.Rows.item(0).Cells
                    If cell.Column.ToString.Contains("[hidden]") = False Then
                        txt.AutoCompleteCustomSource.Add(cell.Column.ToString)
                        txt.AutoCompleteCustomSource.Add(cell.Column.Header.Caption)
                    End If
                Next
                ModWndw.Controls.Add(txt)
                ' After the modal dialog closes, a non-empty Col2Focus names the column to jump to
                ' in the current row. Col2Focus is then cleared so the next search starts empty.
                AddHandler txt.KeyDown, AddressOf modwnd_keydown
                ModWndw.ShowDialog()
                If Col2Focus <> "" Then
                    ' Cells.Exists is checked first, so a name that matches no column leaves the
                    ' active cell where it was.
                    If grditems.Rows(grditems.ActiveCell.Row.Index).Cells.Exists(Col2Focus) Then
                        grditems.ActiveCell = grditems.Rows(grditems.ActiveCell.Row.Index).Cells(Col2Focus)
                        grditems.ActiveColScrollRegion.ScrollColIntoView(grditems.ActiveCell.Column)
                    End If
                    Col2Focus = ""
                Else
                    Exit Sub
                End If

            ElseIf e.KeyCode = Keys.H And e.Control And e.Shift = False Then
                ' Ctrl+H without Shift runs find and replace over numbers. Both boxes accept at
                ' most six characters, and their keys and text changes go to txtbox_keypress and
                ' txtChange.
                If grditems.ActiveCell Is Nothing Then Exit Sub
                ModWndw = New Form
                ModWndw.StartPosition = FormStartPosition.CenterScreen
                ModWndw.MaximizeBox = False
                ModWndw.MinimizeBox = False
                ModWndw.Size = New Size(250, 150)
                ModWndw.KeyPreview = True
                ModWndw.FormBorderStyle = FormBorderStyle.FixedSingle
                ModWndw.Text = "Find and Replace"
                AddHandler ModWndw.Load, AddressOf modwndw_load
                AddHandler ModWndw.KeyDown, AddressOf modwnd_keydown
                Dim l1 As New Label
                l1.Text = "&Find"
                l1.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                l1.TabIndex = 0
                l1.AutoSize = True
                l1.Location = New Point(10, 12)
                ModWndw.Controls.Add(l1)
                Dim l2 As New Label
                l2.Text = "Re&place"
                l2.TabIndex = 3
                l2.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                l2.AutoSize = True
                l2.Location = New Point(10, 42)
                ModWndw.Controls.Add(l2)
                Dim txt As New TextBox
                txt.Name = "txtfind"
                txt.Size = New Size(150, 50)
                txt.MaxLength = 6
                txt.TabIndex = 2
                txt.Location = New Point(80, 10)
                ' IIf turns a null cell into an empty string and Val reads that as 0, so the Find
                ' box shows "0" for a null cell. A cell holding 12.5 shows "12.5".
                txt.Text = Val(IIf(IsDBNull(grditems.ActiveCell.Value), "", grditems.ActiveCell.Value))
                AddHandler txt.KeyPress, AddressOf txtbox_keypress
                AddHandler txt.TextChanged, AddressOf txtChange
                ModWndw.Controls.Add(txt)
                Dim txt2 As New TextBox
                txt2.Name = "txtrep"
                txt2.MaxLength = 6
                txt2.TabIndex = 4
                txt2.Size = New Size(150, 50)
                txt2.Location = New Point(80, 40)
                AddHandler txt2.KeyPress, AddressOf txtbox_keypress
                AddHandler txt2.TextChanged, AddressOf txtChange
                ModWndw.Controls.Add(txt2)
                Dim btn2 As New Button, btn1 As New Button()
                btn2.Name = "btnreplace"
                btn1.Name = "btncancel"
                btn2.TabIndex = 5
                btn1.TabIndex = 6
                btn2.Size = New Size(103, 25)
                btn1.Size = New Size(103, 25)
                btn2.Text = "&Replace"
                btn1.Text = "&Cancel"
                btn2.Location = New Point(10, 80)
                btn1.Location = New Point(130, 80)
                btn2.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                btn1.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                AddHandler btn2.Click, AddressOf btn_clik
                AddHandler btn1.Click, AddressOf btn_clik
                ModWndw.Controls.Add(btn2)
                ModWndw.Controls.Add(btn1)

                ' When GetFilter returns text, it is shown under the buttons and the dialog grows
                ' 15 pixels per extra line. A three-line filter has UBound 2, giving a height of
                ' 150 + 30 + 10 = 190.
                Dim strFilter As String = GetFilter()
                If strFilter <> "" Then
                    Dim lbl6 As New Label
                    lbl6.Text = strFilter
                    lbl6.AutoSize = True
                    lbl6.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                    lbl6.AutoSize = True
                    lbl6.Location = New Point(10, 120)
                    ModWndw.Controls.Add(lbl6)
                    Dim UbndFil As Integer = UBound(strFilter.Split(vbNewLine))
                    ModWndw.Size = New Size(250, 150 + (UbndFil * 15) + 10)
                End If
                ' FindStr and Repstr are cleared before the dialog and read after it closes. A
                ' replacement runs only if both are non-empty and their numeric values differ.
                FindStr = ""
                Repstr = ""
                ModWndw.ShowDialog()
                ReplaceVal = Val(Repstr)
                FindVal = Val(FindStr)
                If FindStr <> "" And Repstr <> "" Then
                    If ReplaceVal = FindVal Then
                        Exit Sub
                    End If
                    EnableDisableControls()
                    grditems.BeginUpdate()
                    IsPasting = True
                    ' Only visible, filtered-in rows are checked, and only visible, non-null cells
                    ' from index 3 on. A cell matches when its text begins with FindVal's text, so
                    ' finding 5 also changes 50 and 5.25 but not 15.
                    For Each Row In grditems.Rows.GetFilteredInNonGroupByRows
                        If Row.Hidden = False Then
                            For x = 3 To Row.Cells.Count - 1
                                If IsDBNull(Row.Cells(x).Value) = False And Row.Cells(x).Column.Hidden = False _
                                    AndAlso Row.Cells(x).Value.ToString.StartsWith( _
                                    FindVal.ToString(), StringComparison.Ordinal) Then
                                    Row.Cells(x).Value = ReplaceVal
                                    ' rw and Col2 keep the last changed cell, and the cursor moves
                                    ' there afterwards. If nothing matched, both stay 0 and the
                                    ' cursor goes to row 0, cell 0.
                                    rw = Row.Cells(x).Row.Index
                                    Col2 = x
                                End If
                            Next
                        End If
                    Next
                    ' FindVal and ReplaceVal are reset after the loop, and FindStr and Repstr are
                    ' cleared below on every path out of this branch.
                    FindVal = Nothing
                    ReplaceVal = Nothing
                    IsPasting = False
                    grditems.UpdateData()
                    grditems.EndUpdate()
                    EnableDisableControls()
                    grditems.ActiveCell = grditems.Rows(rw).Cells(Col2)
                    grditems.ActiveColScrollRegion.ScrollColIntoView(grditems.ActiveCell.Column)
                    grditems.ActiveCell.Activate()
                    grditems.ActiveCell.Selected = True
                    grditems.Focus()
                End If
                FindStr = ""
                Repstr = ""
                Exit Sub
            ElseIf e.KeyCode = Keys.H And e.Control And e.Shift Then
                ' Ctrl+Shift+H sets every visible, non-null cell from index 3 on, in the visible
                ' filtered-in rows, to one number. An empty Replace box leaves the grid unchanged.
                If grditems.ActiveCell Is Nothing Then Exit Sub
                ModWndw = New Form
                ModWndw.StartPosition = FormStartPosition.CenterScreen
                ModWndw.MaximizeBox = False
                ModWndw.MinimizeBox = False
                ModWndw.Size = New Size(250, 100)
                ModWndw.KeyPreview = True
                ModWndw.FormBorderStyle = FormBorderStyle.FixedSingle
                ModWndw.Text = "Replace All"
                AddHandler ModWndw.Load, AddressOf modwndw_load
                AddHandler ModWndw.KeyDown, AddressOf modwnd_keydown
                Dim l1 As New Label
                l1.Text = "Re&place"
                l1.TabIndex = 0
                l1.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                l1.AutoSize = True
                l1.Location = New Point(10, 10)
                ModWndw.Controls.Add(l1)
                Dim txt2 As New TextBox
                txt2.Name = "txtrep"
                txt2.TabIndex = 1
                txt2.MaxLength = 6
                txt2.Size = New Size(150, 50)
                txt2.Location = New Point(80, 10)
                AddHandler txt2.KeyPress, AddressOf txtbox_keypress
                AddHandler txt2.TextChanged, AddressOf txtChange
                ModWndw.Controls.Add(txt2)
                Dim btn2 As New Button, btn1 As New Button()
                btn2.Name = "btnreplace"
                btn2.TabIndex = 3
                btn2.Size = New Size(103, 25)
                btn1.Size = New Size(103, 25)
                btn2.Text = "Replace &All"
                btn1.Text = "&Cancel"
                btn1.TabIndex = 4
                btn1.Name = "btncancel"
                btn2.Location = New Point(10, 40)
                btn1.Location = New Point(130, 40)
                btn2.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                btn1.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                AddHandler btn2.Click, AddressOf btn_clik
                AddHandler btn1.Click, AddressOf btn_clik
                ModWndw.Controls.Add(btn2)
                ModWndw.Controls.Add(btn1)

                ' The same filter label and height rule as in Ctrl+H applies, starting from a
                ' 100-pixel base: a two-line filter gives 100 + 15 + 10 = 125.
                Dim strFilter As String = GetFilter()
                If strFilter <> "" Then
                    Dim lbl6 As New Label
                    lbl6.Text = strFilter
                    lbl6.AutoSize = True
                    lbl6.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                    lbl6.AutoSize = True
                    lbl6.Location = New Point(10, 70)
                    ModWndw.Controls.Add(lbl6)
                    Dim UbndFil As Integer = UBound(strFilter.Split(vbNewLine))
                    ModWndw.Size = New Size(250, 100 + (UbndFil * 15) + 10)
                End If
                Repstr = ""
                ModWndw.ShowDialog()
                ReplaceVal = Val(Repstr)
                If Repstr <> "" Then
                    EnableDisableControls()
                    grditems.BeginUpdate()
                    IsPasting = True
                    For Each Row In grditems.Rows.GetFilteredInNonGroupByRows
                        If Row.Hidden = False Then
                            For x = 3 To Row.Cells.Count - 1
                                If IsDBNull(Row.Cells(x).Value) = False And Row.Cells(x).Column.Hidden = False _
                                     AndAlso Row.Cells(x).Value <> ReplaceVal Then
                                    Row.Cells(x).Value = Val(ReplaceVal)
                                    rw = Row.Cells(x).Row.Index
                                    Col2 = x
                                End If
                            Next
                        End If
                    Next
                    FindVal = Nothing
                    ReplaceVal = Nothing
                    IsPasting = False
                    grditems.UpdateData()
                    grditems.EndUpdate()
                    EnableDisableControls()
                    grditems.ActiveCell = grditems.Rows(rw).Cells(Col2)
                    grditems.ActiveColScrollRegion.ScrollColIntoView(grditems.ActiveCell.Column)
                    grditems.ActiveCell.Activate()
                    grditems.ActiveCell.Selected = True
                    grditems.Focus()
                End If
                Repstr = ""
                Exit Sub
            ElseIf e.KeyCode = Keys.F1 And e.Control Then
                ' Ctrl+F1 opens a margin dialog with a read-only current value, a New Margin box
                ' limited to five characters, and Apply and Cancel buttons wired to btn_clik. No
                ' grid change happens in this method after the dialog closes.
                If grditems.ActiveCell Is Nothing Then Exit Sub
                ModWndw = New Form
                ModWndw.StartPosition = FormStartPosition.CenterScreen
                ModWndw.MaximizeBox = False
                ModWndw.MinimizeBox = False
                ModWndw.Size = New Size(330, 150)
                ModWndw.KeyPreview = True
                ModWndw.FormBorderStyle = FormBorderStyle.FixedSingle
                ModWndw.Text = "Colourant Margin Setting"
                AddHandler ModWndw.KeyDown, AddressOf modwnd_keydown
                Dim l1 As New Label
                l1.Text = "Current Margin %"
                l1.TabIndex = 0
                l1.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                l1.AutoSize = True
                l1.Location = New Point(10, 12)
                ModWndw.Controls.Add(l1)
                Dim l2 As New Label
                l2.Text = "&New Margin %"
                l2.TabIndex = 2
                l2.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                l2.AutoSize = True
                l2.Location = New Point(10, 42)
                ModWndw.Controls.Add(l2)
                Dim txt As New TextBox
                txt.Name = "txtold"
                txt.Size = New Size(150, 50)
                txt.TabIndex = 1
                txt.MaxLength = 5
                txt.Location = New Point(140, 10)
                ' Reads max(mih_color_margin) over a range of item codes from med_item_hdr and
                ' shows it with two decimals through Val and "0.00", so 12.5 shows as "12.50".
                txt.Text = Val(modcommon.CON.GetValueFromTbl("Select max(mih_color_margin)" & _
                " from med_item_hdr with (nolock) where mih_item_code < 500000 and mih_item_code <>1", True, Nothing, 30)).ToString("0.00")
                txt.Enabled = False
                txt.BackColor = Color.White
                txt.ForeColor = Color.Black
                ModWndw.Controls.Add(txt)
                Dim txt2 As New TextBox
                txt2.Name = "txtnewMarPer"
                txt2.TabIndex = 3
                txt2.MaxLength = 5
                txt2.Size = New Size(150, 50)
                txt2.Location = New Point(140, 40)
                AddHandler txt2.KeyPress, AddressOf txtbox_keypress
                AddHandler txt2.TextChanged, AddressOf txtChange
                ModWndw.Controls.Add(txt2)
                Dim btn2 As New Button, btn1 As New Button()
                btn2.Name = "btnapply"
                btn2.Size = New Size(103, 25)
                btn1.Size = New Size(103, 25)
                btn2.Text = "&Apply"
                btn1.Text = "&Cancel"
                btn1.Name = "btncancel"
                btn2.Location = New Point(60, 80)
                btn1.Location = New Point(180, 80)
                btn2.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                btn1.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                AddHandler btn2.Click, AddressOf btn_clik
                AddHandler btn1.Click, AddressOf btn_clik

                AddHandler txt2.KeyPress, AddressOf txtbox_keypress
                ModWndw.Controls.Add(btn2)
                ModWndw.Controls.Add(btn1)
                ' LblStat is placed on the button row and starts hidden. It holds a two-line wait
                ' message.
                Dim LblStat As New Infragistics.Win.Misc.UltraLabel
                LblStat.Name = "lblstat"
                LblStat.Location = New Point(0, 80)
                LblStat.Size = New Size(330, 25)
                LblStat.UseOsThemes = DefaultableBoolean.False
                LblStat.Visible = False
                LblStat.Text = "Update may take several minutes..." & vbNewLine & "Please wait..."
                LblStat.Appearance.TextHAlign = Infragistics.Win.HAlign.Center
                LblStat.Font = New Font("Verdana", 8.25, FontStyle.Bold)
                ModWndw.Controls.Add(LblStat)
                ModWndw.ShowDialog()
                Exit Sub
            ElseIf (e.KeyCode = Keys.N Or e.KeyCode = Keys.P) And e.Control Then
                ' Ctrl+N and Ctrl+P move to the next or previous non-null cell in visible column
                ' order. hshColVsPos maps a visible position to a cell key, and each wrapped row
                ' is scanned starting from position 3 or ending at it.
                If grditems.ActiveCell Is Nothing Or grditems.ActiveRow.Index = -1 Then Exit Sub
                Dim Brk As Boolean = False
                Dim rownum As Integer = grditems.ActiveRow.Index
                Dim colnum As Integer
                Dim colLimit As Integer
                Dim colIncr As Integer
                If e.KeyCode = Keys.P Then
                    ' Ctrl+P starts one position to the left. From position 0 it wraps to the last
                    ' position of the row above, except on row 0, where it scans row 0 again from
                    ' its end. With 12 positions, position 0 on row 4 becomes position 11 on row
                    ' 3.
                    colnum = grditems.ActiveCell.Column.Header.VisiblePosition - 1
                    If colnum = -1 Then
                        colnum = hshColVsPos.Count - 1
                        If rownum <> 0 Then
                            rownum = rownum - 1
                        End If
                    End If
                    colLimit = 3
                    colIncr = -1
                ElseIf e.KeyCode = Keys.N Then
                    ' Ctrl+N steps forward, and past the last position it restarts at 3 on the
                    ' next row. On the last row the two row changes cancel out, so it stays there.
                    ' For example, with 10 rows, row 4 wraps to row 5 and row 9 stays at row 9.
                    colnum = grditems.ActiveCell.Column.Header.VisiblePosition + 1
                    If colnum = hshColVsPos.Count Then
                        colnum = 3
                        If rownum = grditems.Rows.Count - 1 Then
                            rownum = rownum - 1
                        End If
                        rownum = rownum + 1
                    End If
                    colLimit = hshColVsPos.Count - 1
                    colIncr = 1
                End If
CellLoop:
                ' Each pass of CellLoop checks one row. A hidden or filtered-out row is skipped
                ' whole; otherwise the first non-null cell met in the chosen direction becomes
                ' active, focused and selected, and the method ends.
                If grditems.Rows(rownum).Hidden = False And _
                grditems.Rows(rownum).IsFilteredOut = False Then
                    For x = colnum To colLimit Step colIncr

                        ' Positions without an entry in hshColVsPos are passed over, as are null
                        ' cells.
                        If hshColVsPos.ContainsKey(x) = True Then
                            If IsDBNull(grditems.Rows(rownum).Cells.Item(hshColVsPos.Item(x)).Value) = False Then

                                grditems.ActiveCell = grditems.Rows(rownum).Cells.Item(hshColVsPos.Item(x))

                                grditems.ActiveColScrollRegion.ScrollColIntoView(grditems.ActiveCell.Column)
                                grditems.ActiveCell.Activate()
                                grditems.ActiveCell.Selected = False
                                grditems.ActiveCell.Selected = True

                                grditems.Focus()
                                e.SuppressKeyPress = True
                                e.Handled = True
                                Exit Sub
                            End If
                        End If
                    Next
                End If
                ' If this row had no match, the search moves one row in the chosen direction and
                ' scans that row's full range: from the last position down to 3, or from 3 up to
                ' the last.
                If colIncr = -1 Then
                    rownum = rownum - 1
                    colnum = hshColVsPos.Count - 1
                    colLimit = 3
                Else
                    rownum = rownum + 1
                    colnum = 3
                    colLimit = hshColVsPos.Count - 1
                End If

                ' Going past the first or last row ends the search and leaves the active cell
                ' unchanged.
                If rownum = -1 Or rownum > grditems.Rows.Count - 1 Then Exit Sub


                ' Brk is never set to True, so the search ends only through the returns above.
                If Brk = False Then
                    GoTo CellLoop
                End If

            End If


        Catch ex As Exception
            ' On any error IsPasting is cleared, a BeginUpdate still open is ended, and the
            ' message is both shown and written to the event log.
            IsPasting = False
            ' EnableDisableControls is called in pairs around each bulk write above. Here it is
            ' called once more, and only while btnUpdate is disabled.
            If btnUpdate.Enabled = False Then
                EnableDisableControls()
            End If
            If grditems.IsUpdating = True Then grditems.EndUpdate()
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub


End Class
