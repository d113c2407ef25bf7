' Stand-in for the commercial diagram control, written from its callers in src/ (see README):
' the enums, the small value holders and the event arguments of the control.
Namespace Lassalle.Flow

    Public Enum GridStyle
        None
        Dots
    End Enum

    Public Enum ShapeStyle
        Rectangle
        Ellipse
    End Enum

    ''' <summary>
    ''' Where a node's text sits: the name's start gives the horizontal place, its end the vertical.
    ''' </summary>
    Public Enum Alignment
        CenterTOP
        CenterBOTTOM
        LeftJustifyTOP
        RightJustifyTOP
    End Enum

    Public Enum ArrowStyle
        None
    End Enum

    Public Enum Jump
        None
    End Enum

    ''' <summary>
    ''' None and All both leave the mouse to select, move and link. Zoom zooms to the dragged
    ''' rectangle and Pan scrolls while dragging.
    ''' </summary>
    Public Enum MouseAction
        None
        All
        Zoom
        Pan
    End Enum

    Public Enum ScrollbarsDisplayMode
        None
        WhenNecessary
        Always
    End Enum

    Public Enum LinkCreationMode
        ManualSingleClick
    End Enum

    Public Enum HandleSize
        Huge
    End Enum

    Public Enum AutoSize
        None
        NodeToImage
        NodeToText
    End Enum

    Public Enum AttachmentStyle
        Allowed
    End Enum

    ''' <summary>
    ''' Straight and StraightLine both draw one straight segment. OrthogonalEx draws horizontal and
    ''' vertical segments that turn halfway across.
    ''' </summary>
    Public Enum LineStyle
        Straight
        StraightLine
        OrthogonalEx
    End Enum

    Public Class Zoom
        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Single
        Public ReadOnly Property Y As Single
    End Class

    ''' <summary>
    ''' The dots are drawn while Draw is True and Style is not None. Snap rounds moved nodes to Size.
    ''' </summary>
    Public Class Grid
        Public Property Style As GridStyle = GridStyle.Dots
        Public Property Draw As Boolean
        Public Property Size As New Size(16, 16)
        Public Property Snap As Boolean
    End Class

    ''' <summary>
    ''' Tells whether the control shows a scroll bar. It is worked out from the zoomed diagram and
    ''' the control's size, so it holds at once, also while the control is not on screen.
    ''' </summary>
    Public Class ScrollInfo
        Friend m_Visible As Boolean

        Public ReadOnly Property Visible As Boolean
            Get
                Return m_Visible
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Setting a style repaints the item that owns it.
    ''' </summary>
    Public Class Shape
        Private ReadOnly m_Owner As Item
        Private m_Style As ShapeStyle

        Friend Sub New(owner As Item)
            m_Owner = owner
        End Sub

        Public Property Style As ShapeStyle
            Get
                Return m_Style
            End Get
            Set(value As ShapeStyle)
                m_Style = value
                m_Owner.Changed()
            End Set
        End Property
    End Class

    Public Class Line
        Private ReadOnly m_Owner As Item
        Private m_Style As LineStyle

        Friend Sub New(owner As Item)
            m_Owner = owner
        End Sub

        Public Property DoubleLine As Boolean

        Public Property Style As LineStyle
            Get
                Return m_Style
            End Get
            Set(value As LineStyle)
                m_Style = value
                m_Owner.Changed()
            End Set
        End Property
    End Class

    Public Class Arrow
        Public Property Style As ArrowStyle
    End Class

    ''' <summary>
    ''' Raised before a link dragged from Org to Dst is added. Setting Cancel.Cancel to True stops it.
    ''' </summary>
    Public Class BeforeAddLinkEventArgs
        Inherits EventArgs

        Public Sub New(org As Node, dst As Node)
            Me.Org = org
            Me.Dst = dst
        End Sub

        Public ReadOnly Property Org As Node
        Public ReadOnly Property Dst As Node
        Public ReadOnly Property Cancel As New System.ComponentModel.CancelEventArgs()
    End Class

End Namespace
