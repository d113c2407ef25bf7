' Stand-in for the commercial diagram control, written from its callers in src/ (see README):
' the items of a diagram, nodes and the links between them.
Imports System.Collections.ObjectModel
Imports System.Drawing.Drawing2D

Namespace Lassalle.Flow

    ''' <summary>
    ''' The common part of nodes and links. Setting a property that shows repaints the diagram.
    ''' </summary>
    Public MustInherit Class Item
        Friend m_Flow As AddFlow
        Private m_DrawColor As Color = Color.Black
        Private m_DrawWidth As Integer = 1
        Private m_Selected As Boolean

        Public Property Tag As Object
        Public Property Selectable As Boolean = True

        Public Property DrawColor As Color
            Get
                Return m_DrawColor
            End Get
            Set(value As Color)
                m_DrawColor = value
                Changed()
            End Set
        End Property

        Public Property DrawWidth As Integer
            Get
                Return m_DrawWidth
            End Get
            Set(value As Integer)
                m_DrawWidth = value
                Changed()
            End Set
        End Property

        ''' <summary>
        ''' Can be set whatever Selectable says. Selectable only rules what a click selects.
        ''' </summary>
        Public Property Selected As Boolean
            Get
                Return m_Selected
            End Get
            Set(value As Boolean)
                m_Selected = value
                Changed()
            End Set
        End Property

        Public MustOverride Sub Remove()

        Friend Sub Changed()
            If m_Flow IsNot Nothing Then m_Flow.Changed()
        End Sub
    End Class

    Public Class Node
        Inherits Item
        Private m_Location As PointF
        Private m_Size As SizeF
        Private m_Text As String
        Private m_Font As Font = Control.DefaultFont
        Private m_TextColor As Color = Color.Black
        Private m_FillColor As Color = Color.White
        Private m_ImageIndex As Integer = -1
        Private m_AutoSize As AutoSize
        Private m_Alignment As Alignment
        Private m_Transparent As Boolean
        Private m_Parent As Node
        Private Shared ReadOnly s_Measure As Graphics = Graphics.FromImage(New Bitmap(1, 1))

        Public Sub New(x As Single, y As Single, width As Single, height As Single, text As String)
            m_Location = New PointF(x, y)
            m_Size = New SizeF(width, height)
            m_Text = text
            Shape = New Shape(Me)
            Links = New LinkCollection(Me)
        End Sub

        Public ReadOnly Property Shape As Shape
        ''' <summary>
        ''' Every link attached to the node, going out or coming in.
        ''' </summary>
        Public ReadOnly Property Links As LinkCollection
        Public ReadOnly Property Children As New List(Of Node)
        Public Property Tooltip As String
        Public Property LabelEdit As Boolean = True
        Public Property Logical As Boolean = True
        Public Property HighlightChildren As Boolean = True
        Public Property AttachmentStyle As AttachmentStyle
        Public Property OutLinkable As Boolean = True
        Public Property InLinkable As Boolean = True
        Public Property XSizeable As Boolean = True
        Public Property YSizeable As Boolean = True
        Public Property XMoveable As Boolean = True
        Public Property YMoveable As Boolean = True
        Public Property Dock As DockStyle

        ''' <summary>
        ''' Setting it moves this node alone: children follow their parent only when the mouse drags it.
        ''' </summary>
        Public Property Location As PointF
            Get
                Return m_Location
            End Get
            Set(value As PointF)
                m_Location = value
                Changed()
            End Set
        End Property

        Public Property Size As SizeF
            Get
                Return m_Size
            End Get
            Set(value As SizeF)
                m_Size = value
                Changed()
            End Set
        End Property

        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value
                ApplyAutoSize()
            End Set
        End Property

        Public Property Font As Font
            Get
                Return m_Font
            End Get
            Set(value As Font)
                m_Font = value
                ApplyAutoSize()
            End Set
        End Property

        Public Property TextColor As Color
            Get
                Return m_TextColor
            End Get
            Set(value As Color)
                m_TextColor = value
                Changed()
            End Set
        End Property

        Public Property FillColor As Color
            Get
                Return m_FillColor
            End Get
            Set(value As Color)
                m_FillColor = value
                Changed()
            End Set
        End Property

        ''' <summary>
        ''' Index into the control's Images, -1 for none.
        ''' </summary>
        Public Property ImageIndex As Integer
            Get
                Return m_ImageIndex
            End Get
            Set(value As Integer)
                m_ImageIndex = value
                ApplyAutoSize()
            End Set
        End Property

        ''' <summary>
        ''' NodeToImage keeps the node the size of its image, NodeToText the size of its text.
        ''' </summary>
        Public Property AutoSize As AutoSize
            Get
                Return m_AutoSize
            End Get
            Set(value As AutoSize)
                m_AutoSize = value
                ApplyAutoSize()
            End Set
        End Property

        Public Property Alignment As Alignment
            Get
                Return m_Alignment
            End Get
            Set(value As Alignment)
                m_Alignment = value
                Changed()
            End Set
        End Property

        ''' <summary>
        ''' A transparent node draws neither its fill nor its outline, only image and text.
        ''' </summary>
        Public Property Transparent As Boolean
            Get
                Return m_Transparent
            End Get
            Set(value As Boolean)
                m_Transparent = value
                Changed()
            End Set
        End Property

        ''' <summary>
        ''' Setting it makes this node one of the parent's Children (and leaves the old parent's).
        ''' </summary>
        Public Property Parent As Node
            Get
                Return m_Parent
            End Get
            Set(value As Node)
                If m_Parent IsNot Nothing Then m_Parent.Children.Remove(Me)
                m_Parent = value
                If value IsNot Nothing Then value.Children.Add(Me)
            End Set
        End Property

        Friend ReadOnly Property Bounds As RectangleF
            Get
                Return New RectangleF(m_Location, m_Size)
            End Get
        End Property

        Friend ReadOnly Property Center As PointF
            Get
                Return New PointF(m_Location.X + m_Size.Width / 2, m_Location.Y + m_Size.Height / 2)
            End Get
        End Property

        ''' <summary>
        ''' Scrolls the diagram so that the node is centred, unless it is in view already.
        ''' </summary>
        Public Sub BringIntoView()
            If m_Flow IsNot Nothing Then m_Flow.ShowRectangle(Bounds)
        End Sub

        ''' <summary>
        ''' Removes the node, its children and all their links from the diagram. The removed children
        ''' keep their Parent.
        ''' </summary>
        Public Overrides Sub Remove()
            If m_Parent IsNot Nothing Then m_Parent.Children.Remove(Me)
            Drop()
        End Sub

        Private Sub Drop()
            For Each child In Children.ToList()
                child.Drop()
            Next
            Links.Clear()
            If m_Flow IsNot Nothing Then m_Flow.Nodes.Remove(Me)
        End Sub

        Friend Sub CopyFrom(d As Node)
            Shape.Style = d.Shape.Style
            DrawColor = d.DrawColor
            DrawWidth = d.DrawWidth
            FillColor = d.FillColor
            TextColor = d.TextColor
            Font = d.Font
            Alignment = d.Alignment
            HighlightChildren = d.HighlightChildren
            LabelEdit = d.LabelEdit
            XSizeable = d.XSizeable
            YSizeable = d.YSizeable
        End Sub

        Friend Sub ApplyAutoSize()
            If m_AutoSize = AutoSize.NodeToImage AndAlso m_Flow IsNot Nothing AndAlso m_ImageIndex >= 0 AndAlso m_ImageIndex < m_Flow.Images.Count Then
                m_Size = m_Flow.Images(m_ImageIndex).Size
            ElseIf m_AutoSize = AutoSize.NodeToText Then
                SyncLock s_Measure
                    m_Size = s_Measure.MeasureString(If(m_Text, ""), m_Font) + New SizeF(2, 0)
                End SyncLock
            End If
            Changed()
        End Sub
    End Class

    Public Class Link
        Inherits Item

        Friend Sub New(org As Node, dst As Node)
            Me.Org = org
            Me.Dst = dst
            Line = New Line(Me)
        End Sub

        Public ReadOnly Property Org As Node
        Public ReadOnly Property Dst As Node
        Public ReadOnly Property Line As Line
        Public ReadOnly Property ArrowDst As New Arrow()
        Public Property AdjustOrg As Boolean
        Public Property AdjustDst As Boolean
        Public Property Jump As Jump
        Public Property DashStyle As DashStyle

        ''' <summary>
        ''' The route from the centre of Org to the centre of Dst, worked out afresh on each call from
        ''' Line.Style. A link keeps no bend points of its own, so clearing the list changes nothing.
        ''' </summary>
        Public ReadOnly Property Points As List(Of PointF)
            Get
                Dim a = Org.Center, b = Dst.Center
                If Line.Style = LineStyle.OrthogonalEx Then
                    Dim midX = (a.X + b.X) / 2
                    Return New List(Of PointF) From {a, New PointF(midX, a.Y), New PointF(midX, b.Y), b}
                End If
                Return New List(Of PointF) From {a, b}
            End Get
        End Property

        ''' <summary>
        ''' Removes the link from the diagram and from the Links of both its nodes.
        ''' </summary>
        Public Overrides Sub Remove()
            Org.Links.Remove(Me)
            Dst.Links.Remove(Me)
            If m_Flow IsNot Nothing Then
                m_Flow.m_Links.Remove(Me)
                m_Flow.Changed()
                m_Flow = Nothing
            End If
        End Sub

        Friend Sub CopyFrom(d As Link)
            DrawColor = d.DrawColor
            DrawWidth = d.DrawWidth
            DashStyle = d.DashStyle
            Line.Style = d.Line.Style
            Line.DoubleLine = d.Line.DoubleLine
            ArrowDst.Style = d.ArrowDst.Style
            AdjustOrg = d.AdjustOrg
            AdjustDst = d.AdjustDst
            Jump = d.Jump
        End Sub
    End Class

    ''' <summary>
    ''' The nodes of a diagram, in drawing order: a later node lies on top.
    ''' </summary>
    Public Class NodeCollection
        Inherits Collection(Of Node)
        Private ReadOnly m_Flow As AddFlow

        Friend Sub New(flow As AddFlow)
            m_Flow = flow
        End Sub

        ''' <summary>
        ''' Adds a new node that takes the control's DefNodeProp. A node made with New keeps its own
        ''' properties when it is added.
        ''' </summary>
        Public Overloads Function Add(location As PointF, size As SizeF) As Node
            Dim n As New Node(location.X, location.Y, size.Width, size.Height, "")
            n.CopyFrom(m_Flow.DefNodeProp)
            Add(n)
            Return n
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As Node)
            MyBase.InsertItem(index, item)
            item.m_Flow = m_Flow
            item.ApplyAutoSize()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).m_Flow = Nothing
            MyBase.RemoveItem(index)
            m_Flow.Changed()
        End Sub
    End Class

    Public Class LinkCollection
        Inherits Collection(Of Link)
        Private ReadOnly m_Node As Node

        Friend Sub New(owner As Node)
            m_Node = owner
        End Sub

        ''' <summary>
        ''' Links this node (Org) to dst. The new link takes the control's DefLinkProp.
        ''' </summary>
        Public Overloads Function Add(dst As Node) As Link
            Dim l As New Link(m_Node, dst)
            Dim flow = m_Node.m_Flow
            If flow IsNot Nothing Then
                l.CopyFrom(flow.DefLinkProp)
                flow.m_Links.Add(l)
                l.m_Flow = flow
            End If
            Add(l)
            If dst IsNot m_Node Then dst.Links.Add(l)
            l.Changed()
            Return l
        End Function

        ''' <summary>
        ''' Removes every link of the node from the diagram, at both ends.
        ''' </summary>
        Protected Overrides Sub ClearItems()
            For Each l In Me.ToList()
                l.Remove()
            Next
        End Sub
    End Class

    Public Class ImageCollection
        Inherits List(Of Image)

        ''' <summary>
        ''' Returns the index of the added image.
        ''' </summary>
        Public Shadows Function Add(image As Image) As Integer
            MyBase.Add(image)
            Return Count - 1
        End Function
    End Class

End Namespace
