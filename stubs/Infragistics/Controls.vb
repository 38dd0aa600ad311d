' Stand-in for the Infragistics WinForms controls used by PriceUpdate: the simple controls (panel,
' label, button, combo editor, numeric editor, progress bar), built on the matching
' System.Windows.Forms controls. Written from PriceUpdate's calls and the public API documentation.
Imports System.ComponentModel
Imports Infragistics.Win

Namespace Infragistics.Win.Misc

    ''' <summary>A panel whose children go in ClientArea, a container filling it.</summary>
    Public Class UltraPanel
        Inherits Panel
        Private ReadOnly m_client As New Panel With {.Dock = DockStyle.Fill, .Name = "ClientArea"}

        Public Sub New()
            Controls.Add(m_client)
        End Sub
        Public ReadOnly Property ClientArea As Panel
            Get
                Return m_client
            End Get
        End Property
    End Class

    ''' <summary>A label that shows its Appearance's colours, bold font and horizontal alignment.</summary>
    Public Class UltraLabel
        Inherits Label
        Private WithEvents m_app As New Appearance()

        Public Property Appearance As Appearance
            Get
                Return m_app
            End Get
            Set(value As Appearance)
                m_app = If(value, New Appearance())
                ApplyAppearance()
            End Set
        End Property
        Public Property UseOsThemes As DefaultableBoolean

        Private Sub m_app_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles m_app.Changed
            ApplyAppearance()
        End Sub
        Private Sub ApplyAppearance()
            If Not m_app.ForeColor.IsEmpty Then ForeColor = m_app.ForeColor
            If Not m_app.BackColor.IsEmpty Then BackColor = m_app.BackColor
            TextAlign = m_app.Alignment(TextAlign)
            If m_app.HasFontData Then Font = m_app.FontData.Apply(Font)
        End Sub
    End Class

    ''' <summary>A push button.</summary>
    Public Class UltraButton
        Inherits Button

        ''' <summary>
        ''' ButtonStyle is only stored, and the control draws as a plain WinForms button. In
        ''' Infragistics, ButtonStyle changes how the button is drawn.
        ''' </summary>
        Public Property ButtonStyle As UIElementButtonStyle
    End Class

End Namespace

Namespace Infragistics.Win.UltraWinEditors

    Public Enum NumericType
        [Integer] = 0
        [Double]
    End Enum

    ''' <summary>An item of a value list: a data value shown as DisplayText.</summary>
    Public Class ValueListItem
        Public Sub New(ByVal dataValue As Object, ByVal displayText As String)
            Me.DataValue = dataValue
            Me.DisplayText = displayText
        End Sub
        Public Property DataValue As Object
        Public Property DisplayText As String
        Public Overrides Function ToString() As String
            Return If(DisplayText, If(DataValue Is Nothing, "", DataValue.ToString()))
        End Function
    End Class

    Public Class ValueListItemsCollection
        Implements IEnumerable
        Private ReadOnly m_combo As ComboBox
        Friend Sub New(ByVal combo As ComboBox)
            m_combo = combo
        End Sub
        Public Function Add(ByVal dataValue As Object, ByVal displayText As String) As ValueListItem
            Dim item As New ValueListItem(dataValue, displayText)
            m_combo.Items.Add(item)
            Return item
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_combo.Items.GetEnumerator()
        End Function
    End Class

    ''' <summary>A combo box of value-list items; Value is the selected item's data value.</summary>
    Public Class UltraComboEditor
        Inherits ComboBox
        Implements ISupportInitialize
        Private ReadOnly m_items As ValueListItemsCollection
        Private m_style As Infragistics.Win.DropDownStyle = Infragistics.Win.DropDownStyle.Default
        Public Event ValueChanged As EventHandler

        Public Sub New()
            m_items = New ValueListItemsCollection(Me)
        End Sub
        Public Shadows ReadOnly Property Items As ValueListItemsCollection
            Get
                Return m_items
            End Get
        End Property
        Public Shadows Property DropDownStyle As Infragistics.Win.DropDownStyle
            Get
                Return m_style
            End Get
            Set(value As Infragistics.Win.DropDownStyle)
                m_style = value
                MyBase.DropDownStyle = If(value = Infragistics.Win.DropDownStyle.DropDownList, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)
            End Set
        End Property
        Public Property DisplayStyle As EmbeddableElementDisplayStyle
        Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            MyBase.OnSelectedIndexChanged(e)
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>
    ''' A numeric text editor. Used by the grid as a cell editor component: cells using it edit through
    ''' an EditorWithMask, and MinValue / MaxValue bound the values accepted when the edit ends.
    ''' </summary>
    Public Class UltraNumericEditor
        Inherits TextBox
        Implements ISupportInitialize
        Public Property MaskInput As String
        Public Property MinValue As Object
        Public Property MaxValue As Object
        Public Property NumericType As NumericType
        Public Property PromptChar As Char = "_"c

        ''' <summary>True when the value lies within MinValue and MaxValue (those that are set).</summary>
        Friend Function InRange(ByVal value As Decimal) As Boolean
            Try
                If MinValue IsNot Nothing AndAlso value < Convert.ToDecimal(MinValue) Then Return False
                If MaxValue IsNot Nothing AndAlso value > Convert.ToDecimal(MaxValue) Then Return False
            Catch ex As Exception
            End Try
            Return True
        End Function

        ''' <summary>Integer and fraction digits allowed by a "{double:-9.2}" style mask (-1 when unlimited).</summary>
        Friend Sub MaskDigits(ByRef intDigits As Integer, ByRef fracDigits As Integer, ByRef allowMinus As Boolean)
            intDigits = -1 : fracDigits = If(NumericType = NumericType.Integer, 0, -1) : allowMinus = True
            If String.IsNullOrEmpty(MaskInput) Then Return
            ' Only a mask of the braced form, such as "{double:-9.2}", is read, giving 9 integer
            ' digits, 2 fraction digits and a minus sign. Any other mask, such as one spelled with
            ' "n" digit placeholders, fails the match and leaves the digits unlimited here.
            ' Infragistics applies such masks.
            Dim m = System.Text.RegularExpressions.Regex.Match(MaskInput, "\{\w+:(-?)(\d+)(?:\.(\d+))?\}")
            If Not m.Success Then Return
            allowMinus = m.Groups(1).Value = "-"
            intDigits = CInt(m.Groups(2).Value)
            fracDigits = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace Infragistics.Win.UltraWinProgressBar

    Public Enum ProgressBarStyle
        [Default] = 0
        Continuous
    End Enum

    ''' <summary>A progress bar; Value is kept within Minimum..Maximum.</summary>
    Public Class UltraProgressBar
        Inherits ProgressBar
        Private WithEvents m_app As New Appearance()
        Private WithEvents m_fill As New Appearance()
        Private m_style As ProgressBarStyle

        Public Property Appearance As Appearance
            Get
                Return m_app
            End Get
            Set(value As Appearance)
                m_app = If(value, New Appearance())
            End Set
        End Property
        Public Property FillAppearance As Appearance
            Get
                Return m_fill
            End Get
            Set(value As Appearance)
                m_fill = If(value, New Appearance())
                ApplyColours(Nothing, EventArgs.Empty)
            End Set
        End Property
        Public Shadows Property Style As ProgressBarStyle
            Get
                Return m_style
            End Get
            Set(value As ProgressBarStyle)
                m_style = value
                MyBase.Style = If(value = ProgressBarStyle.Continuous, Windows.Forms.ProgressBarStyle.Continuous, Windows.Forms.ProgressBarStyle.Blocks)
            End Set
        End Property
        ''' <summary>
        ''' SegmentWidth is only stored and never reaches the drawn bar. In Infragistics, it sets
        ''' the width of each drawn segment.
        ''' </summary>
        Public Property SegmentWidth As Integer
        Public Property UseOsThemes As DefaultableBoolean
        Public Shadows Property Value As Integer
            Get
                Return MyBase.Value
            End Get
            Set(value As Integer)
                MyBase.Value = Math.Max(Minimum, Math.Min(Maximum, value))
            End Set
        End Property

        Private Sub ApplyColours(ByVal sender As Object, ByVal e As EventArgs) Handles m_app.Changed, m_fill.Changed
            If Not m_app.BackColor.IsEmpty Then BackColor = m_app.BackColor
            If Not m_fill.BackColor.IsEmpty Then ForeColor = m_fill.BackColor
        End Sub
    End Class

End Namespace
