' Designer-side half of a Windows Forms window built from Infragistics controls: a data grid,
' panels, a combo editor with its label, four buttons, status labels, a progress bar and a numeric
' editor. The constructor builds these controls, and Dispose releases the component container
' before the base form. Module-level fields hold state shared by the form's event handlers, such
' as paste flags, find and replace values, column positions and lookup tables.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Infragistics.Win.UltraWinEditors
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinProgressBar
Imports Infragistics.Win
Imports Infragistics.Shared.Serialization
Imports PriceUpdate.GlobalUtilities
Imports PriceUpdate.PriceUpdateUtils
Imports Infragistics.Win.Misc
Imports PriceUpdate.DBOperations
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMarginSetting
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes MyBase.Dispose run even if releasing the component container
        ' throws.
        Try
            ' When disposing is False the call comes from finalization, so managed components are
            ' left alone, and components stays Nothing if no component was ever added to it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents UltraPanel1 As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents UltraPanel3 As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents UltraPanel2 As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents grditems As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents UltraPanel4 As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents cmbenter As Infragistics.Win.UltraWinEditors.UltraComboEditor
    Friend WithEvents lblenter As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents btnModifed As Infragistics.Win.Misc.UltraButton
    Friend WithEvents btnClear As Infragistics.Win.Misc.UltraButton
    Friend WithEvents btnUpdate As Infragistics.Win.Misc.UltraButton
    Friend WithEvents btnexit As Infragistics.Win.Misc.UltraButton
    Friend WithEvents UltraPanel5 As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents lblRowNo As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents lblrep As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents lblfnd As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents lblcv As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents lblCellCnt As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents lblloadmsg As System.Windows.Forms.Label
    Friend WithEvents lblsplpaste As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents ProgBar As Infragistics.Win.UltraWinProgressBar.UltraProgressBar
    Friend WithEvents UltraLabel2 As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents UltraLabel1 As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents UltraLabel3 As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents UltraLabel4 As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents Num_EditiorComp As Infragistics.Win.UltraWinEditors.UltraNumericEditor

#Region "Local Varaibles"

    Dim ColName As String
    Dim lastcolindx As Integer
    Dim IsPasting As Boolean = False
    Dim PasteVlaue As String = ""
    ''' <summary>
    ''' Because this field is WithEvents, assigning a new form to it unhooks Handles-bound handlers
    ''' from the old form and attaches them to the new one.
    ''' </summary>
    Dim WithEvents ModWndw As Form
    Private Col2Focus As String
    Dim FindVal As Decimal
    Dim ReplaceVal As Decimal
    Dim Repstr As String
    Dim FindStr As String
    Dim PrevCOlPos As Integer
    Dim PrevCOlName As String
    ''' <summary>
    ''' Both tables are created with the form instance, so code can add to or read them without
    ''' first checking for Nothing.
    ''' </summary>
    Private hshRowCol As New Hashtable
    Private SkipChar As Boolean
    Private hshColVsPos As New Hashtable
    ''' <summary>
    ''' Starts False, like IsPasting, until code sets it.
    ''' </summary>
    Dim formloaded As Boolean
    Private baseMarginFor As String
    Private cmdlinearg() As String

#End Region

    ''' <summary>
    ''' InitializeComponent must run first, since every WithEvents control field stays Nothing until
    ''' it is assigned there.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
