' Stand-in for the Infragistics WinForms controls used by PriceUpdate: the shared Infragistics.Win
' types (appearances, font data, common enums and the cell editors). Written from PriceUpdate's calls
' and the vendor's public API documentation only.
Namespace Infragistics.Win

    ''' <summary>
    ''' Mimics the shared Infragistics.Win appearance, font and cell-editor types as a settings
    ''' store and a thin text-box wrapper. Each FontData and Appearance property setter raises a
    ''' Changed event, and an Appearance re-raises the Changed event of its FontData, so an owning
    ''' control can redraw after any change. Editors reach the grid's editing text box through the
    ''' callback given to their constructor. When that callback yields Nothing, the editor's text
    ''' reads as empty, its selection reads as zero and its setters do nothing.
    ''' </summary>
    Public Enum DefaultableBoolean
        [Default] = 0
        [True] = 1
        [False] = 2
    End Enum

    Public Enum UIElementBorderStyle
        [Default] = 0
        None
        Dotted
        Solid
        Rounded4
    End Enum

    Public Enum GradientStyle
        [Default] = 0
        Vertical
        Horizontal
    End Enum

    Public Enum GradientAlignment
        [Default] = 0
        Element
    End Enum

    Public Enum TextTrimming
        [Default] = 0
        EllipsisCharacter
    End Enum

    Public Enum HeaderStyle
        [Default] = 0
        WindowsXPCommand
    End Enum

    Public Enum Alpha
        [Default] = 0
        Transparent
    End Enum

    Public Enum HAlign
        [Default] = 0
        Left
        Center
        Right
    End Enum

    Public Enum DropDownStyle
        [Default] = 0
        DropDownList
    End Enum

    Public Enum EmbeddableElementDisplayStyle
        [Default] = 0
        WindowsVista = 7
    End Enum

    Public Enum UIElementButtonStyle
        [Default] = 0
        Office2010Button = 20
    End Enum

    ''' <summary>Font settings of an appearance; unset values are Default / Nothing / 0.</summary>
    Public Class FontData
        Private m_name As String
        Private m_size As Single
        Private m_bold, m_italic, m_underline, m_strikeout As DefaultableBoolean
        Friend Event Changed As EventHandler

        Private Sub Touch()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Public Property Name As String
            Get
                Return m_name
            End Get
            Set(value As String)
                m_name = value : Touch()
            End Set
        End Property
        Public Property SizeInPoints As Single
            Get
                Return m_size
            End Get
            Set(value As Single)
                m_size = value : Touch()
            End Set
        End Property
        Public Property Bold As DefaultableBoolean
            Get
                Return m_bold
            End Get
            Set(value As DefaultableBoolean)
                m_bold = value : Touch()
            End Set
        End Property
        Public Property Italic As DefaultableBoolean
            Get
                Return m_italic
            End Get
            Set(value As DefaultableBoolean)
                m_italic = value : Touch()
            End Set
        End Property
        Public Property Underline As DefaultableBoolean
            Get
                Return m_underline
            End Get
            Set(value As DefaultableBoolean)
                m_underline = value : Touch()
            End Set
        End Property
        Public Property Strikeout As DefaultableBoolean
            Get
                Return m_strikeout
            End Get
            Set(value As DefaultableBoolean)
                m_strikeout = value : Touch()
            End Set
        End Property

        ''' <summary>The font to draw with: base with these settings applied on top.</summary>
        Friend Function Apply(ByVal baseFont As Font) As Font
            If baseFont Is Nothing Then Return Nothing
            If m_name Is Nothing AndAlso m_size <= 0 AndAlso m_bold = DefaultableBoolean.Default AndAlso m_italic = DefaultableBoolean.Default _
                AndAlso m_underline = DefaultableBoolean.Default AndAlso m_strikeout = DefaultableBoolean.Default Then Return baseFont
            Dim style As FontStyle = baseFont.Style
            style = Flag(style, FontStyle.Bold, m_bold)
            style = Flag(style, FontStyle.Italic, m_italic)
            style = Flag(style, FontStyle.Underline, m_underline)
            style = Flag(style, FontStyle.Strikeout, m_strikeout)
            Try
                Return New Font(If(String.IsNullOrEmpty(m_name), baseFont.FontFamily.Name, m_name), If(m_size > 0, m_size, baseFont.SizeInPoints), style, GraphicsUnit.Point)
            Catch ex As ArgumentException
                Return baseFont
            End Try
        End Function

        Private Shared Function Flag(ByVal style As FontStyle, ByVal bit As FontStyle, ByVal v As DefaultableBoolean) As FontStyle
            If v = DefaultableBoolean.True Then Return style Or bit
            If v = DefaultableBoolean.False Then Return style And Not bit
            Return style
        End Function
    End Class

    ''' <summary>
    ''' A set of display settings. Colours read back exactly what was set and are Color.Empty when
    ''' unset. Owners that display the appearance listen to Changed.
    ''' </summary>
    Public Class Appearance
        Private m_fore, m_back, m_back2, m_border As Color
        Private m_gradient As GradientStyle
        Private m_gradAlign As GradientAlignment
        Private m_borderAlpha As Alpha
        Private m_trim As TextTrimming
        Private m_hAlign As HAlign
        Private WithEvents m_font As FontData
        Friend Event Changed As EventHandler

        Private Sub Touch()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Private Sub m_font_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles m_font.Changed
            Touch()
        End Sub

        Public Property ForeColor As Color
            Get
                Return m_fore
            End Get
            Set(value As Color)
                m_fore = value : Touch()
            End Set
        End Property
        Public Property BackColor As Color
            Get
                Return m_back
            End Get
            Set(value As Color)
                m_back = value : Touch()
            End Set
        End Property
        Public Property BackColor2 As Color
            Get
                Return m_back2
            End Get
            Set(value As Color)
                m_back2 = value : Touch()
            End Set
        End Property
        Public Property BorderColor As Color
            Get
                Return m_border
            End Get
            Set(value As Color)
                m_border = value : Touch()
            End Set
        End Property
        Public Property BackGradientStyle As GradientStyle
            Get
                Return m_gradient
            End Get
            Set(value As GradientStyle)
                m_gradient = value : Touch()
            End Set
        End Property
        Public Property BackGradientAlignment As GradientAlignment
            Get
                Return m_gradAlign
            End Get
            Set(value As GradientAlignment)
                m_gradAlign = value : Touch()
            End Set
        End Property
        Public Property BorderAlpha As Alpha
            Get
                Return m_borderAlpha
            End Get
            Set(value As Alpha)
                m_borderAlpha = value : Touch()
            End Set
        End Property
        Public Property TextTrimming As TextTrimming
            Get
                Return m_trim
            End Get
            Set(value As TextTrimming)
                m_trim = value : Touch()
            End Set
        End Property
        Public Property TextHAlign As HAlign
            Get
                Return m_hAlign
            End Get
            Set(value As HAlign)
                m_hAlign = value : Touch()
            End Set
        End Property
        ''' <summary>TextHAlign by name ("Left", "Center", "Right", "Default").</summary>
        Public Property TextHAlignAsString As String
            Get
                Return m_hAlign.ToString()
            End Get
            Set(value As String)
                TextHAlign = CType([Enum].Parse(GetType(HAlign), value, True), HAlign)
            End Set
        End Property
        Public ReadOnly Property FontData As FontData
            Get
                If m_font Is Nothing Then m_font = New FontData()
                Return m_font
            End Get
        End Property

        Friend ReadOnly Property HasFontData As Boolean
            Get
                Return m_font IsNot Nothing
            End Get
        End Property

        ''' <summary>ContentAlignment for a label, from TextHAlign (Default gives the fallback).</summary>
        Friend Function Alignment(ByVal fallback As ContentAlignment) As ContentAlignment
            Select Case m_hAlign
                Case HAlign.Left : Return ContentAlignment.MiddleLeft
                Case HAlign.Center : Return ContentAlignment.MiddleCenter
                Case HAlign.Right : Return ContentAlignment.MiddleRight
            End Select
            Return fallback
        End Function
    End Class

    ''' <summary>
    ''' The editor of a cell. While its cell is in edit mode it works on the grid's editing text box
    ''' (selection and text); otherwise its selection members do nothing.
    ''' </summary>
    Public Class EmbeddableEditorBase
        Private ReadOnly m_box As Func(Of TextBox)

        ''' <param name="box">Gives the editing text box while the cell is in edit mode, else Nothing.</param>
        Protected Friend Sub New(ByVal box As Func(Of TextBox))
            m_box = box
        End Sub

        Private ReadOnly Property Box As TextBox
            Get
                Return If(m_box Is Nothing, Nothing, m_box())
            End Get
        End Property

        Public Overridable ReadOnly Property SupportsSelectableText As Boolean
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property CurrentEditText As String
            Get
                Return If(Box Is Nothing, "", Box.Text)
            End Get
        End Property
        Public ReadOnly Property TextLength As Integer
            Get
                Return CurrentEditText.Length
            End Get
        End Property
        Public Property SelectionStart As Integer
            Get
                Return If(Box Is Nothing, 0, Box.SelectionStart)
            End Get
            Set(value As Integer)
                If Box Is Nothing Then Return
                Box.SelectionStart = Math.Max(0, Math.Min(value, Box.TextLength))
            End Set
        End Property
        Public Property SelectionLength As Integer
            Get
                Return If(Box Is Nothing, 0, Box.SelectionLength)
            End Get
            Set(value As Integer)
                If Box Is Nothing Then Return
                Box.SelectionLength = Math.Max(0, Math.Min(value, Box.TextLength - Box.SelectionStart))
            End Set
        End Property
        ''' <summary>The selected text; setting it replaces the selection and puts the caret after it.</summary>
        Public Property SelectedText As String
            Get
                If Box Is Nothing Then Return ""
                Return Box.Text.Substring(Box.SelectionStart, Box.SelectionLength)
            End Get
            Set(value As String)
                If Box Is Nothing Then Return
                ReplaceSelection(Box, value)
            End Set
        End Property

        Friend Shared Sub ReplaceSelection(ByVal box As TextBox, ByVal value As String)
            Dim s As Integer = Math.Min(box.SelectionStart, box.TextLength)
            Dim l As Integer = Math.Min(box.SelectionLength, box.TextLength - s)
            box.Text = box.Text.Remove(s, l).Insert(s, If(value, ""))
            box.SelectionStart = s + If(value, "").Length
            box.SelectionLength = 0
        End Sub
    End Class

    ''' <summary>The masked editor used by numeric editor components.</summary>
    Public Class EditorWithMask
        Inherits EmbeddableEditorBase
        Protected Friend Sub New(ByVal box As Func(Of TextBox))
            MyBase.New(box)
        End Sub
    End Class

End Namespace
