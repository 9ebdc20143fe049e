' Stand-in for the DevComponents DotNetBar controls used by the form designers: thin subclasses of WinForms controls.
' Only the members the designers and forms use; style settings are kept and not drawn.

Namespace DevComponents.DotNetBar

    Public Enum eButtonColor
        BlueOrb
        BlueWithBackground
        OrangeWithBackground
    End Enum

    Public Enum eColorSchemePart
        PanelBackground
        PanelBackground2
        PanelBorder
        PanelText
    End Enum

    Public Enum eCornerType
        Rounded
    End Enum

    Public Enum eDotNetBarStyle
        Office2007
    End Enum

    Public Enum eScrollBarAppearance
        ApplicationScroll
    End Enum

    Public Enum eShortcut
        F2
    End Enum

    Public Enum eStyleBorderType
        Solid
    End Enum

    Public Enum eStyleTextAlignment
        Near
        Center
    End Enum

    ' Style settings the designers assign (Style, Border, BackgroundStyle).
    Public Class ElementStyle
        Public Property [Class] As String
        Public Property BackColorSchemePart As eColorSchemePart
        Public Property BackColor2SchemePart As eColorSchemePart
        Public Property BackColorGradientAngle As Integer
        Public Property BorderColorSchemePart As eColorSchemePart
        Public Property BorderBottom As eStyleBorderType
        Public Property BorderLeft As eStyleBorderType
        Public Property BorderRight As eStyleBorderType
        Public Property BorderTop As eStyleBorderType
        Public Property BorderBottomWidth As Integer
        Public Property BorderLeftWidth As Integer
        Public Property BorderRightWidth As Integer
        Public Property BorderTopWidth As Integer
        Public Property CornerDiameter As Integer
        Public Property CornerType As eCornerType
        Public Property TextAlignment As eStyleTextAlignment
        Public Property TextLineAlignment As eStyleTextAlignment
        Public Property TextColorSchemePart As eColorSchemePart
    End Class

    Public Class ButtonX
        Inherits Button
        Public Property ColorTable As eButtonColor
    End Class

    Public Class LabelX
        Inherits Label
        Public Property TextAlignment As StringAlignment
    End Class

    ''' <summary>
    ''' This BalloonTip only keeps AlertAnimationDuration and never shows a balloon, unlike
    ''' DotNetBar's, which pops up tips over the controls it is attached to.
    ''' </summary>
    Public Class BalloonTip
        Inherits System.ComponentModel.Component
        Public Property AlertAnimationDuration As Integer
    End Class

End Namespace

Namespace DevComponents.DotNetBar.Controls

    Public Class TextBoxX
        Inherits TextBox
        Public ReadOnly Property Border As New ElementStyle
    End Class

    Public Class CheckBoxX
        Inherits CheckBox
        Public Property CheckValue As Object
    End Class

    Public Class GroupPanel
        Inherits Panel
        Public Property CanvasColor As Color
        Public Property ColorSchemeStyle As eDotNetBarStyle
        Public ReadOnly Property Style As New ElementStyle
    End Class

    Public Class ProgressBarX
        Inherits ProgressBar
    End Class

    Public Class Slider
        Inherits TrackBar
        Public Sub New()
            Maximum = 100
        End Sub
        Public Property [Step] As Integer
    End Class

End Namespace

Namespace DevComponents.DotNetBar.ScrollBar

    Public Class HScrollBarAdv
        Inherits HScrollBar
        Public Property Appearance As eScrollBarAppearance
    End Class

End Namespace

Namespace DevComponents.Editors

    Public Class InputButtonSettings
        Public Property Shortcut As DevComponents.DotNetBar.eShortcut
    End Class

    ' An up-down box of whole numbers (NumericUpDown holds the value, the range and the increment).
    Public Class IntegerInput
        Inherits NumericUpDown
        Public ReadOnly Property BackgroundStyle As New DevComponents.DotNetBar.ElementStyle
        Public ReadOnly Property ButtonFreeText As New InputButtonSettings
        Public Property ShowUpDown As Boolean
        Public Property MinValue As Integer
            Get
                Return CInt(Minimum)
            End Get
            Set(value As Integer)
                Minimum = value
            End Set
        End Property
        Public Property MaxValue As Integer
            Get
                Return CInt(Maximum)
            End Get
            Set(value As Integer)
                Maximum = value
            End Set
        End Property
        Public Shadows Property Value As Integer
            Get
                Return CInt(MyBase.Value)
            End Get
            Set(value As Integer)
                MyBase.Value = value
            End Set
        End Property
    End Class

End Namespace
