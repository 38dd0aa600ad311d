' On the first activation after loading, it prepares the margin settings screen. It logs a session
' header, takes the database name and a connection argument from the command line, and opens the
' connection. It then checks that sp_priceupdate exists, sets up the Enter-key combo box, and
' loads and shows the grid. Any failure in setup or loading shows a message and ends the
' application.
Imports System.ComponentModel
Partial Public Class frmMarginSetting
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

#Region "Resize"
#End Region

    Private Sub frmMarginSetting_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Static keeps this flag across activations, so setup runs once; it is set before any work
        ' so that later activations, such as returning from a message box, skip setup.
        Static blnactive As Boolean
        Dim ex As Exception
        ' Activations before the form has loaded are ignored and do not use up the one-time setup.
        If formloaded = False Then Exit Sub
        If blnactive = False Then

            Try
                blnactive = True
                WriteToEventLog("--------------------------------")
                WriteToEventLog("Date:" & Now)
                WriteToEventLog("--------------------------------")
                WriteToEventLog("Creating connection...")

                InitApplicationPrep("RPOS7")
                cmdlinearg = System.Environment.GetCommandLineArgs()

                ' Element 0 is the executable, so only a call with exactly two arguments sets
                ' DBname and the shared connection; otherwise DBname keeps its current value.
                If cmdlinearg.Length = 3 Then
                    DBname = cmdlinearg(1)

                    common_connection.initializeConnectionObject(cmdlinearg(2))
                End If

                CON = New classConnection(DBname)

                ' An empty result means the procedure was not found, and the application logs,
                ' warns and ends.
                If CON.GetValueFromTbl("select OBJECT_ID('sp_priceupdate')", True, Nothing, 30).ToString <> "" Then
                Else
                    WriteToEventLog("sp_priceupdate procedure is missing in RPOS7 DB..")
                    WriteToEventLog("Margin settings screen will work only predefined data. " & vbCrLf & "Please check the necessary components were added. ")
                    MsgBox(vbCrLf & "Margin settings screen will work only predefined data. " & vbCrLf & _
                        "Please check the necessary components were added. " & vbCrLf, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Margin Settings")
                    End
                End If
                'Binding the data to the combobox
                cmbenter.Items.Add(0, "Below Cell")
                cmbenter.Items.Add(1, "Next Cell")
                cmbenter.DropDownStyle() = Infragistics.Win.DropDownStyle.DropDownList
                cmbenter.SelectedIndex = 0
            Catch ex
                blnactive = True
                EnableDisableControls()
                lblloadmsg.Visible = False
                UltraPanel1.Visible = True
                btnexit.Enabled = True
                MsgBox("Aruguments Wrong" & Space(50) & vbCrLf & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Margin Settings")
                WriteToEventLog(ex.Message & " Connect database")
                End
            End Try

            Try
                ' Data loads only after setup succeeded, and the resize runs once the panel is
                ' visible so the layout fits the shown grid.
                Loaddata()

                lblloadmsg.Visible = False
                UltraPanel1.Visible = True
                frmMarginSetting_Resize(sender, e)
            Catch ex
                MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Margin Settings")
                WriteToEventLog(ex.Message & ". Load Data")
                End
            End Try
        End If


    End Sub

    ''' <summary>
    ''' A cell holding DBNull is tinted ivory and gets no editor change, even in a decimal column; a
    ''' non-null cell whose column type name matches gets Num_EditiorComp as its editor.
    ''' </summary>
    Public Sub ShowEmptyCellAsNonEditable()

        With grditems

            If .Rows.Count > 0 Then

                For Each drow As Infragistics.Win.UltraWinGrid.UltraGridRow In .Rows
                    For Each cell As Infragistics.Win.UltraWinGrid.UltraGridCell In drow.Cells
                        If IsDBNull(cell.Value) Then
                            cell.Appearance.BackColor = Color.Ivory
                        ElseIf cell.Column.DataType.ToString = "System.Money" Or cell.Column.DataType.ToString = ("System.Decimal") Then
                            cell.EditorComponent = Num_EditiorComp

                        End If
                    Next
                Next
            End If

        End With
    End Sub
End Class
