' Handlers on the grditems grid that check or veto user actions before they take effect: cell
' edits, column moves, opening the column chooser, multi-cell selection and double-click editing.
' They share the form's IsPasting flag and cell Tag values, and the chooser check reads row and
' cell colours. Every handler catches its own exceptions, shows them in a message box and writes
' them to the event log.
Option Strict Off

Imports System.Data.SqlClient
Imports System.Collections

Partial Public Class frmMarginSetting
    Inherits System.Windows.Forms.Form

    Private Sub grditems_AfterRowFilterChanged(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.AfterRowFilterChangedEventArgs) Handles grditems.AfterRowFilterChanged
        Try
            ' After any filter change the counter is reset to 0, with a total of the filtered-in
            ' rows that are not group-by rows.
            lblRowNo.Text = 0 & " of " & grditems.Rows.FilteredInNonGroupByRowCount
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub
    Private Sub grditems_BeforeCellUpdate(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.BeforeCellUpdateEventArgs) Handles grditems.BeforeCellUpdate
        Try
            ' While pasting, or for a row whose Index is -1, only the pre-edit value is recorded
            ' and the empty-value check is skipped.
            If IsPasting Or e.Cell.Row.Index = -1 Then
                ' The Tag is set only while it is Nothing, so it keeps the value from before the
                ' first edit even after several edits.
                If e.Cell.Tag Is Nothing Then e.Cell.Tag = e.Cell.Value
                Exit Sub
            End If

            If grditems.ActiveCell.Tag Is Nothing Then grditems.ActiveCell.Tag = e.Cell.Value
            ' Cancelling leaves the cell's old value in place when the new value is DBNull.
            If IsDBNull(e.NewValue) Then MsgBox("Empty values not allowed") : e.Cancel = True : Exit Sub
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub
    Private Sub grditems_BeforeColPosChanged(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.BeforeColPosChangedEventArgs) Handles grditems.BeforeColPosChanged
        Try
            ' Only the first dragged header is checked. A column moved from visible position 1 is
            ' cancelled, but one moved from position 5 is allowed.
            If e.PosChanged = Infragistics.Win.UltraWinGrid.PosChanged.Moved And e.ColumnHeaders(0).VisiblePosition < 3 Then e.Cancel = True : MsgBox("you cant position any column between (Company Name,Product Name and Base)")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub

    Private Sub grditems_BeforeColumnChooserDisplayed(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.BeforeColumnChooserDisplayedEventArgs) Handles grditems.BeforeColumnChooserDisplayed
        Try
            Dim row As Infragistics.Win.UltraWinGrid.UltraGridRow
            Dim intCount As Integer = 0
            Dim ColCount As Integer
            For Each row In grditems.Rows
                ' Only LavenderBlush rows are scanned, and only from cell index 3 on. Each visible
                ' cell with a blue fore colour adds one to the count.
                If row.Appearance.BackColor = Color.LavenderBlush Then
                    For ColCount = 3 To row.Cells.Count - 1
                        If row.Cells(ColCount).Appearance.ForeColor = Color.Blue And Not row.Cells(ColCount).Column.Hidden Then
                            intCount = intCount + 1
                        End If
                    Next
                End If
            Next
            ' A single matching cell is enough to cancel the chooser. The display order below is
            ' still set after a cancel.
            If intCount > 0 Then e.Cancel = True : MsgBox("Column chooser Settings not available.Clear the changes and try..")
            e.Dialog.ColumnChooserControl.ColumnDisplayOrder = Infragistics.Win.UltraWinGrid.ColumnDisplayOrder.SameAsGrid
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub

    Private Sub grditems_BeforeSelectChange(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.BeforeSelectChangeEventArgs) Handles grditems.BeforeSelectChange
        Try
            Dim count1 As Integer
            Dim htcol As New Hashtable
            ' A multi-cell selection must lie in one column. The first cell seeds the table, and
            ' each later cell must match a column name already stored. For cells in columns A, A,
            ' B, the third cell cancels the change.
            If e.NewSelections.Cells.Count > 1 Then
                For count1 = 0 To e.NewSelections.Cells.Count - 1
                    If count1 = 0 Or htcol.ContainsValue(e.NewSelections.Cells(count1).Column.ToString) Then
                        htcol.Add(count1, e.NewSelections.Cells(count1).Column.ToString)
                    Else
                        e.Cancel = True
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub

    Private Sub grditems_DoubleClickCell(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.DoubleClickCellEventArgs) Handles grditems.DoubleClickCell
        Try
            ' Rows with Index -1 and DBNull values are left out of editing.
            If e.Cell.Row.Index = -1 Then Exit Sub
            If grditems.ActiveCell Is Nothing Then Exit Sub
            If IsDBNull(grditems.ActiveCell.Value) Then Exit Sub
            If grditems.ActiveCell.Column.DataType.ToString = "System.Decimal" Then
                grditems.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.EnterEditMode)
                ' This puts the caret before the last character. For text "12.50" the length is 5,
                ' so SelStart is 4.
                If e.Cell.IsInEditMode Then e.Cell.SelStart = e.Cell.Text.Length - 1
            Else
                grditems.PerformAction(Infragistics.Win.UltraWinGrid.UltraGridAction.EnterEditMode) 'don't remove this,need for irscolor
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub

End Class
