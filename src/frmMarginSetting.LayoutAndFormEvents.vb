' Saves the grid's display layout to the database table med_grid_layoutAP when the form closes,
' and sets up the form's loading display and keyboard shortcuts. On close, column filters are
' cleared and Save_layout runs. Save_layout writes the layout XML to a temporary file in the
' program folder, reads it back as text, replaces every row in the table with that text, and
' deletes the file. Load shows a centred "Loading" label, sets formloaded, and then calls the
' Activated handler directly.
Imports System.Data.SqlClient
Imports Infragistics.Win.UltraWinGrid

Partial Public Class frmMarginSetting
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Filters are cleared first so the saved layout does not keep the user's current row filters.
    ''' Nothing is saved when the grid has no rows.
    ''' </summary>
    Private Sub frmMarginSetting_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If grditems.Rows.Count > 0 Then
                grditems.Rows.ColumnFilters.ClearAllFilters()
                Save_layout()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog(ex.Message)
        End Try
    End Sub

    Public Sub Save_layout()
        Try
            If grditems.Rows.Count > 0 Then
                Dim Filepath As String
                ' The program's own folder, e.g. "C:\App".
                Filepath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                ' The tick count makes the temporary file name differ on each call.
                Dim LayoutName As String = "Layout" & Now.Ticks
                grditems.DisplayLayout.SaveAsXml(Filepath & "\" & LayoutName)
                If System.IO.File.Exists(Filepath & "\" & LayoutName) Then
                    Dim rdR As New System.IO.StreamReader(Filepath & "\" & LayoutName)
                    Dim StrLayout As String = rdR.ReadToEnd
                    ' The reader is closed at once, so a failing statement below leaves no open
                    ' handle on the file.
                    rdR.Close()
                    ' The table is emptied before the insert, so a completed save leaves exactly
                    ' one layout row, with mgl_is_default 0.
                    CON.ExecuteQry("delete from med_grid_layoutAP", True, Nothing, 30000)
                    ' Single quotes are doubled so the XML fits inside the SQL string literal; for
                    ' example, a caption It's becomes It''s.
                    Dim Str As String = "insert into med_grid_layoutAP(mgl_is_default,mgl_value) values(0,'" & StrLayout.Replace("'", "''") & "')"
                    CON.ExecuteQry(Str, True, Nothing, 30000)
                End If
                ' File.Delete raises no error when the file is missing, so this runs even if the
                ' file was never found.
                System.IO.File.Delete(Filepath & "\" & LayoutName)
            End If
        Catch ex As Exception
            MsgBox("Layout save failed" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog("Layout save failed" & ex.Message)
        End Try
    End Sub

    Private Sub frmMarginSetting_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            UltraPanel1.Visible = False
            ' This centres the label using its width from before it is resized to 255×23. For
            ' example, a form 1000 wide and a label 255 wide give 500 − 127.5 = 372.5, which CInt
            ' rounds to the even number 372.
            lblloadmsg.SetBounds(CInt(Me.Width / 2 - (lblloadmsg.Width / 2)), CInt(Me.Height / 2 - (lblloadmsg.Height / 2)), 255, 23)
            lblloadmsg.Text = "Loading, please wait..."
            lblloadmsg.Font = New Font("Verdana", 14, FontStyle.Bold)
            lblloadmsg.ForeColor = Color.White
            lblloadmsg.Visible = True
            lblloadmsg.Show()
            lblloadmsg.Refresh()
            ' The repaint happens before the Activated handler's work runs on the same thread, so
            ' the message is visible during loading.
            Me.Refresh()
            formloaded = True
            Call frmMarginSetting_Activated(sender, e)
        Catch ex As Exception
            MsgBox("Loading failed" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Margin Settings")
            WriteToEventLog("Loading failed" & ex.Message)
        End Try
    End Sub

    Private Sub cmbenter_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbenter.ValueChanged
        ' Focus moves only when the user is in the combo. A value set from code while the combo is
        ' unfocused leaves focus where it is.
        If cmbenter.Focused = True Then
            grditems.Focus()
        End If
    End Sub

    Private Sub frmMarginSetting_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Each key runs its button's handler only while that button is enabled, so a shortcut can
        ' never do more than a click could.
        If e.KeyCode = Keys.F5 Then
            If btnClear.Enabled = True Then btnClear_Click(sender, e)
        ElseIf e.KeyCode = Keys.F6 Then
            If btnUpdate.Enabled = True Then btnUpdate_Click(sender, e)
        ElseIf e.KeyCode = Keys.F7 Then
            If btnModifed.Enabled = True Then btnModifed_Click(sender, e)
        ElseIf e.KeyCode = Keys.F12 Then
            If btnexit.Enabled = True Then btnexit_Click(sender, e)
        ElseIf e.Alt = True And e.KeyCode = Keys.F4 Then
            e.SuppressKeyPress = True
        End If
    End Sub
End Class
