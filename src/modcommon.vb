' Holds values shared across the program, such as the connection object, command, login strings
' and selected-record details, together with common helpers. The helpers look up the host name,
' give an UltraGrid one fixed appearance, and append messages to logchk.txt in the program folder.
' Once that log reaches 1 MB it is also copied into Log_Archive under the current date.
Imports System.Data.SqlClient
Imports System.IO
Imports Infragistics.Win.UltraWinGrid

Module modcommon
    ''' <summary>
    ''' The margin form runs its layout SQL through this object's ExecuteQry.
    ''' </summary>
    Public CON As classConnection
    Public SQLCMD As SqlCommand
    Public PrintConnection As String
    Public dataSourceName, DBname, SQLpwd As String
    Public MStPk As Integer
    Public MstName, MstTblName, MstMainCol, MstKeyCol As String
    ''' <summary>
    ''' EmpID starts at 1 until some code assigns another value.
    ''' </summary>
    Public EmpID As Integer = 1
    Public VertID As Integer
    Public ProdName As String
    Public SelQry As String

    Public Function get_HostName() As String
        Return System.Net.Dns.GetHostName
    End Function

    Public Sub Pub_Set_Grid_Layout(ByVal grd As UltraGrid)
        With grd
            .DisplayLayout.Scrollbars = Infragistics.Win.UltraWinGrid.Scrollbars.Vertical
            .DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
            .DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
            ' Blank rows fill the visible area below the data and line up with the data columns.
            .DisplayLayout.EmptyRowSettings.ShowEmptyRows = True
            .DisplayLayout.EmptyRowSettings.Style = Infragistics.Win.UltraWinGrid.EmptyRowStyle.AlignWithDataRows
            .DisplayLayout.AutoFitStyle = Infragistics.Win.UltraWinGrid.AutoFitStyle.ExtendLastColumn
            ' Bands(0) settings affect only the top band, while DisplayLayout.Override settings
            ' apply to every band.
            .DisplayLayout.Bands(0).Override.CellAppearance.BorderAlpha = Infragistics.Win.Alpha.Transparent
            .DisplayLayout.Bands(0).Override.CellAppearance.BorderColor = Color.White
            .DisplayLayout.Bands(0).Override.RowAppearance.BorderColor = Color.White
            .DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Default
            .DisplayLayout.Override.BorderStyleHeader = Infragistics.Win.UIElementBorderStyle.Solid
            .UseOsThemes = Infragistics.Win.DefaultableBoolean.False
            .DisplayLayout.Bands(0).Override.HeaderAppearance.BackColor = Color.Aqua
            .DisplayLayout.Override.HotTrackRowAppearance.BackColor = Color.WhiteSmoke

            .DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.False
            .DisplayLayout.Override.SelectedRowAppearance.BackColor = Color.LightBlue
            .DisplayLayout.Override.SelectedRowAppearance.ForeColor = Color.Black
            ' Band-0 columns auto-size to fit the contents of all of their rows.
            .DisplayLayout.Bands(0).Override.ColumnAutoSizeMode = ColumnAutoSizeMode.AllRowsInBand
            .DisplayLayout.Bands(0).Override.CellAppearance.FontData.Name = "Verdana"
            .DisplayLayout.Bands(0).Override.CellAppearance.FontData.SizeInPoints = 10
            .DisplayLayout.Bands(0).Override.CellAppearance.FontData.Bold = Infragistics.Win.DefaultableBoolean.False
            .DisplayLayout.Bands(0).Override.FilterCellAppearance.BorderAlpha = Infragistics.Win.Alpha.Default
            .DisplayLayout.Bands(0).Override.FilterCellAppearance.BorderColor = Color.Black
            .DisplayLayout.Override.DefaultRowHeight = 30
        End With
    End Sub

    Public Sub WriteToEventLog(ByVal msg As String)
        Try
            Dim Filepath As String
            Filepath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            ' Dir returns an empty string when no matching folder exists, so the archive folder is
            ' created on first use.
            If Dir(Filepath & "\Log_Archive", FileAttribute.Directory) = "" Then
                MkDir(Filepath & "\Log_Archive")
            End If
            Dim tempfile As String
            tempfile = Dir(Filepath & "\logchk.txt", FileAttribute.Normal)
            If tempfile <> "" Then
                Dim logfilesize As Double ' File size is got into megabytes. 1 block = 1024 kb. 1024 * 1024 = 1 MB.
                Dim filCopyName As String = Now.ToString("dd-MMM-yyyy")
                ' The size is converted to megabytes and rounded to two places. For example,
                ' 1,047,000 bytes gives 0.9985, which rounds to 1.00 and is archived.
                logfilesize = Math.Round(FileLen(Filepath & "\logchk.txt") / 1024 / 1024, 2)
                If logfilesize >= 1 Then
                    ' The log is copied, not moved, so logchk.txt keeps its content. Every later
                    ' write therefore finds it still at or above the limit and copies it to that
                    ' day's archive name again.
                    FileCopy(Filepath & "\logchk.txt", Filepath & "\Log_Archive\" & filCopyName & ".txt")
                End If
            End If
            Dim intfilenum As Long = FreeFile()
            ' Append mode creates logchk.txt if it is missing and adds each message on its own
            ' line at the end.
            FileOpen(intfilenum, Filepath & "\logchk.txt", OpenMode.Append, OpenAccess.Default, OpenShare.Default, -1)
            PrintLine(intfilenum, " " & msg)
            FileClose(intfilenum)
        Catch ex As Exception

        End Try
    End Sub
End Module
