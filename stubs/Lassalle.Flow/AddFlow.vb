' Stand-in for the commercial diagram control, written from its callers in src/ (see README):
' the scrollable, zoomable WinForms control that draws the nodes and links and lets the mouse
' select, move, link, zoom and pan.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Namespace Lassalle.Flow

    ''' <summary>
    ''' Items keep diagram coordinates. Painting scales them by Zoom and shifts them by the scroll
    ''' offset (ScrollPosition, in client pixels). The scroll range is the zoomed diagram size; the
    ''' control works it out itself, so HorizontalScroll and VerticalScroll answer at once.
    ''' </summary>
    Public Class AddFlow
        Inherits Control

        Friend ReadOnly m_Links As New List(Of Link)
        Private m_Zoom As New Zoom(1, 1)
        Private m_Scroll As Point
        Private m_View As Size
        Private m_Content As Size
        Private m_Mode As ScrollbarsDisplayMode = ScrollbarsDisplayMode.WhenNecessary
        Private m_Dirty As Boolean = True
        Private m_Lock As Integer
        Private m_SettingBars As Boolean
        Private ReadOnly m_HBar As New HScrollBar() With {.Visible = False}
        Private ReadOnly m_VBar As New VScrollBar() With {.Visible = False}
        Private ReadOnly m_HInfo As New ScrollInfo()
        Private ReadOnly m_VInfo As New ScrollInfo()
        Private ReadOnly m_Tip As New ToolTip()
        Private m_TipText As String = ""
        ' A left-button drag: where it began and last was (client points), the node a link would
        ' start from, and the nodes being moved, each with its start and the selected node it follows.
        Private m_Pressed As Boolean
        Private m_Down, m_Last As Point
        Private m_LinkOrg As Node
        Private m_DragStart As PointF
        Private m_Moving As List(Of Tuple(Of Node, PointF, Node))
        Private m_Moved As Boolean

        ''' <summary>
        ''' Raised when a mouse drag has moved nodes. The moved nodes are the selected ones.
        ''' </summary>
        Public Event AfterMove As EventHandler
        Public Event BeforeAddLink As EventHandler(Of BeforeAddLinkEventArgs)
        ''' <summary>
        ''' Raised whenever the scroll offset changes: scroll bar, wheel, pan or ScrollPosition.
        ''' </summary>
        Public Event Scroll As ScrollEventHandler

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
            Nodes = New NodeCollection(Me)
            AddHandler m_HBar.ValueChanged, AddressOf BarScrolled
            AddHandler m_VBar.ValueChanged, AddressOf BarScrolled
            Controls.Add(m_HBar)
            Controls.Add(m_VBar)
        End Sub

        Public Property AutoScroll As Boolean
        Public Property AutoScrollMinSize As Size
        Public Property CanChangeDst As Boolean = True
        Public Property CanChangeOrg As Boolean = True
        Public Property CanDrawNode As Boolean = True
        Public Property CanMultiLink As Boolean = True
        Public Property CanReflexLink As Boolean = True
        Public Property CanSizeNode As Boolean = True
        Public Property CanStretchLink As Boolean = True
        Public Property CanUndoRedo As Boolean = True
        ''' <summary>
        ''' True: dragging moves the selected nodes. False: dragging from a node onto another links them.
        ''' </summary>
        Public Property CanMoveNode As Boolean = True
        Public Property LinkCreationMode As LinkCreationMode
        Public Property LinkHandleSize As HandleSize
        Public Property MouseAction As MouseAction
        Public ReadOnly Property Grid As New Grid()
        Public ReadOnly Property DefNodeProp As New Node(0, 0, 0, 0, "")
        Public ReadOnly Property DefLinkProp As New Link(Nothing, Nothing)
        Public ReadOnly Property Images As New ImageCollection()
        Public ReadOnly Property Nodes As NodeCollection

        ''' <summary>
        ''' A snapshot of the nodes, then the links.
        ''' </summary>
        Public ReadOnly Property Items As List(Of Item)
            Get
                Return Nodes.Cast(Of Item)().Concat(m_Links).ToList()
            End Get
        End Property

        Public ReadOnly Property SelectedItems As List(Of Item)
            Get
                Return Items.Where(Function(i) i.Selected).ToList()
            End Get
        End Property

        ''' <summary>
        ''' The first selected item. Setting it selects that item alone (Nothing clears the selection).
        ''' </summary>
        Public Property SelectedItem As Item
            Get
                Return SelectedItems.FirstOrDefault()
            End Get
            Set(value As Item)
                For Each i In Items
                    If i.Selected <> (i Is value) Then i.Selected = (i Is value)
                Next
            End Set
        End Property

        Public Property Zoom As Zoom
            Get
                Return m_Zoom
            End Get
            Set(value As Zoom)
                m_Zoom = value
                Changed()
            End Set
        End Property

        ''' <summary>
        ''' None shows no bars. WhenNecessary and Always show a bar when the zoomed diagram is larger
        ''' than the view on that side.
        ''' </summary>
        Public Property ScrollbarsDisplayMode As ScrollbarsDisplayMode
            Get
                Return m_Mode
            End Get
            Set(value As ScrollbarsDisplayMode)
                m_Mode = value
                Changed()
            End Set
        End Property

        Public ReadOnly Property HorizontalScroll As ScrollInfo
            Get
                Sync()
                Return m_HInfo
            End Get
        End Property

        Public ReadOnly Property VerticalScroll As ScrollInfo
            Get
                Sync()
                Return m_VInfo
            End Get
        End Property

        ''' <summary>
        ''' The scroll offset in client pixels, clamped to the scroll range when set.
        ''' </summary>
        Public Property ScrollPosition As Point
            Get
                Sync()
                Return m_Scroll
            End Get
            Set(value As Point)
                Sync()
                Dim p As New Point(Math.Max(0, Math.Min(value.X, m_Content.Width - m_View.Width)), Math.Max(0, Math.Min(value.Y, m_Content.Height - m_View.Height)))
                Dim moved = p <> m_Scroll
                m_Scroll = p
                m_SettingBars = True
                m_HBar.Value = Math.Min(p.X, m_HBar.Maximum)
                m_VBar.Value = Math.Min(p.Y, m_VBar.Maximum)
                m_SettingBars = False
                If Not moved Then Return
                Invalidate()
                RaiseEvent Scroll(Me, New ScrollEventArgs(ScrollEventType.ThumbPosition, p.X))
            End Set
        End Property

        ''' <summary>
        ''' As a scrollable control gives it: the negated scroll offset.
        ''' </summary>
        Public ReadOnly Property AutoScrollPosition As Point
            Get
                Return New Point(-ScrollPosition.X, -ScrollPosition.Y)
            End Get
        End Property

        Public Sub BeginUpdate()
            m_Lock += 1
        End Sub

        Public Sub EndUpdate()
            m_Lock = Math.Max(0, m_Lock - 1)
            Changed()
        End Sub

        ''' <summary>
        ''' The unzoomed size from the diagram's origin to the far corner of its nodes.
        ''' </summary>
        Public Function GetDiagramSize() As SizeF
            Dim w, h As Single
            For Each n In Nodes
                w = Math.Max(w, n.Location.X + n.Size.Width)
                h = Math.Max(h, n.Location.Y + n.Size.Height)
            Next
            Return New SizeF(w, h)
        End Function

        ''' <summary>
        ''' Turns a client point into a diagram point.
        ''' </summary>
        Public Function PointToAddFlow(pt As Point) As PointF
            Dim s = ScrollPosition
            Return New PointF((pt.X + s.X) / m_Zoom.X, (pt.Y + s.Y) / m_Zoom.Y)
        End Function

        ''' <summary>
        ''' The top-most node at a diagram point, else a link passing near it, else Nothing.
        ''' </summary>
        Public Function GetItemAt(pt As PointF) As Item
            Return HitTest(pt, Function(i) True)
        End Function

        ''' <summary>
        ''' Draws the diagram into a new metafile, without selection marks. My reading of the flags
        ''' from the call sites: selectedOnly takes the selected items (a selected node with its
        ''' children). zoomed draws at the current Zoom, which SaveImage raises to the maximum for
        ''' detail and PrintPreview 0 fits to the view; otherwise 1:1. fullExtent takes the diagram
        ''' from its origin to its far corner, as the tiled print and CopyImage 3 ("full extent")
        ''' ask; otherwise the bounding box of the items. background fills the area with BackColor
        ''' first. Width and Height are the exported area's size in pixels.
        ''' </summary>
        Public Function ExportMetafile(selectedOnly As Boolean, zoomed As Boolean, fullExtent As Boolean, background As Boolean) As Metafile
            Dim exported = Items.Where(Function(i) Not selectedOnly OrElse IsSelectedWithParents(i)).ToList()
            Dim area As RectangleF
            If fullExtent Then
                area = New RectangleF(PointF.Empty, GetDiagramSize())
            ElseIf exported.Count > 0 Then
                Dim pts = exported.OfType(Of Node).SelectMany(Function(n) {n.Location, n.Location + n.Size}).Concat(exported.OfType(Of Link).SelectMany(Function(l) l.Points))
                area = RectangleF.FromLTRB(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y))
                area.Inflate(2, 2)
            End If
            Dim z = If(zoomed, m_Zoom, New Zoom(1, 1))
            Dim frame As New Rectangle(0, 0, Math.Max(1, CInt(Math.Ceiling(area.Width * z.X))), Math.Max(1, CInt(Math.Ceiling(area.Height * z.Y))))
            Dim result As Metafile
            Using reference As New Bitmap(1, 1), rg = Graphics.FromImage(reference)
                Dim hdc = rg.GetHdc()
                Try
                    result = New Metafile(hdc, frame, MetafileFrameUnit.Pixel, EmfType.EmfPlusDual)
                Finally
                    rg.ReleaseHdc(hdc)
                End Try
            End Using
            Using g = Graphics.FromImage(result)
                If background Then g.Clear(BackColor)
                g.ScaleTransform(z.X, z.Y)
                g.TranslateTransform(-area.X, -area.Y)
                DrawItems(g, exported, False)
            End Using
            Return result
        End Function

        Friend Sub Changed()
            m_Dirty = True
            Invalidate()
        End Sub

        ''' <summary>
        ''' Scrolls so that a diagram rectangle is centred in the view, unless it is in view already.
        ''' </summary>
        Friend Sub ShowRectangle(r As RectangleF)
            Dim s = ScrollPosition
            Dim z As New RectangleF(r.X * m_Zoom.X, r.Y * m_Zoom.Y, r.Width * m_Zoom.X, r.Height * m_Zoom.Y)
            If Not New RectangleF(s, m_View).Contains(z) Then
                ScrollPosition = New Point(CInt(z.X + z.Width / 2 - m_View.Width / 2), CInt(z.Y + z.Height / 2 - m_View.Height / 2))
            End If
        End Sub

        Private Sub Sync()
            If m_Dirty Then UpdateScrollRange()
        End Sub

        ''' <summary>
        ''' Decides the bars as a scrollable control does: a bar shows when the content is wider (or
        ''' taller) than the client area, less the other bar if that one shows.
        ''' </summary>
        Private Sub UpdateScrollRange()
            m_Dirty = False
            Dim d = GetDiagramSize()
            m_Content = New Size(CInt(Math.Ceiling(d.Width * m_Zoom.X)), CInt(Math.Ceiling(d.Height * m_Zoom.Y)))
            Dim barW = SystemInformation.VerticalScrollBarWidth, barH = SystemInformation.HorizontalScrollBarHeight
            Dim bars = m_Mode <> ScrollbarsDisplayMode.None
            Dim client = ClientSize
            Dim h = bars AndAlso m_Content.Width > client.Width
            Dim v = bars AndAlso m_Content.Height > client.Height - If(h, barH, 0)
            h = bars AndAlso m_Content.Width > client.Width - If(v, barW, 0)
            m_HInfo.m_Visible = h
            m_VInfo.m_Visible = v
            m_View = New Size(Math.Max(0, client.Width - If(v, barW, 0)), Math.Max(0, client.Height - If(h, barH, 0)))
            m_SettingBars = True
            SetBar(m_HBar, h, m_Content.Width, m_View.Width)
            SetBar(m_VBar, v, m_Content.Height, m_View.Height)
            m_HBar.SetBounds(0, m_View.Height, m_View.Width, barH)
            m_VBar.SetBounds(m_View.Width, 0, barW, m_View.Height)
            m_SettingBars = False
            ScrollPosition = m_Scroll
        End Sub

        Private Shared Sub SetBar(bar As ScrollBar, show As Boolean, content As Integer, view As Integer)
            bar.Value = 0
            bar.Maximum = Math.Max(0, content - 1)
            bar.LargeChange = Math.Max(1, view)
            bar.SmallChange = 16
            bar.Visible = show
        End Sub

        Private Sub BarScrolled(sender As Object, e As EventArgs)
            If Not m_SettingBars Then ScrollPosition = New Point(m_HBar.Value, m_VBar.Value)
        End Sub

        Private Function HitTest(pt As PointF, accept As Func(Of Item, Boolean)) As Item
            For i = Nodes.Count - 1 To 0 Step -1
                If Nodes(i).Bounds.Contains(pt) AndAlso accept(Nodes(i)) Then Return Nodes(i)
            Next
            For i = m_Links.Count - 1 To 0 Step -1
                Dim l = m_Links(i), route = l.Points
                For k = 1 To route.Count - 1
                    If Distance(pt, route(k - 1), route(k)) <= 4 / m_Zoom.X + l.DrawWidth / 2 AndAlso accept(l) Then Return l
                Next
            Next
            Return Nothing
        End Function

        Private Shared Function Distance(p As PointF, a As PointF, b As PointF) As Double
            Dim dx = b.X - a.X, dy = b.Y - a.Y
            Dim t = If(dx = 0 AndAlso dy = 0, 0, Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / (dx * dx + dy * dy))))
            Return Math.Sqrt((a.X + t * dx - p.X) ^ 2 + (a.Y + t * dy - p.Y) ^ 2)
        End Function

        Private Shared Function IsSelectedWithParents(i As Item) As Boolean
            If i.Selected Then Return True
            Dim n = TryCast(i, Node)
            Return n IsNot Nothing AndAlso n.Parent IsNot Nothing AndAlso IsSelectedWithParents(n.Parent)
        End Function

        Private ReadOnly Property Editing As Boolean
            Get
                Return MouseAction <> MouseAction.Zoom AndAlso MouseAction <> MouseAction.Pan
            End Get
        End Property

#Region "Mouse"
        ''' <summary>
        ''' The selection changes before MouseDown (and so MouseClick) reaches the handlers: a click
        ''' selects the top-most selectable item alone, Ctrl or Shift adds it, and empty canvas clears
        ''' the selection. Not under MouseAction.Zoom.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Focus()
            If e.Button = MouseButtons.Left Then
                m_Pressed = True
                m_Down = e.Location
                m_Last = e.Location
                m_Moving = Nothing
                m_Moved = False
                Dim pt = PointToAddFlow(e.Location)
                m_LinkOrg = If(Editing AndAlso Not CanMoveNode, TryCast(HitTest(pt, Function(i) TypeOf i Is Node AndAlso DirectCast(i, Node).OutLinkable), Node), Nothing)
                If MouseAction <> MouseAction.Zoom Then
                    Dim hit = HitTest(pt, Function(i) i.Selectable)
                    Dim addTo = (ModifierKeys And (Keys.Control Or Keys.Shift)) <> Keys.None
                    If hit Is Nothing Then
                        If Not addTo Then SelectedItem = Nothing
                    ElseIf addTo Then
                        hit.Selected = True
                    ElseIf Not hit.Selected Then
                        SelectedItem = hit
                    End If
                    If Editing AndAlso CanMoveNode AndAlso TypeOf hit Is Node AndAlso hit.Selected Then StartMove(DirectCast(hit, Node))
                End If
            End If
            MyBase.OnMouseDown(e)
        End Sub

        ''' <summary>
        ''' Takes the selected movable nodes that have no selected ancestor, each with all its
        ''' descendants, which follow whatever their own Moveable flags say.
        ''' </summary>
        Private Sub StartMove(dragNode As Node)
            m_DragStart = dragNode.Location
            m_Moving = New List(Of Tuple(Of Node, PointF, Node))
            For Each n In Nodes
                If n.Selected AndAlso (n.XMoveable OrElse n.YMoveable) AndAlso Not (n.Parent IsNot Nothing AndAlso IsSelectedWithParents(n.Parent)) Then AddMoving(n, n)
            Next
        End Sub

        Private Sub AddMoving(n As Node, root As Node)
            m_Moving.Add(Tuple.Create(n, n.Location, root))
            For Each child In n.Children
                AddMoving(child, root)
            Next
        End Sub

        ''' <summary>
        ''' Moves the dragged nodes (snapping the node under the mouse to the grid when Grid.Snap),
        ''' or redraws the zoom rectangle or the link being drawn. Under MouseAction.Pan a drag
        ''' scrolls, unless a MouseMove handler has scrolled already.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            Dim tip = If(TryCast(GetItemAt(PointToAddFlow(e.Location)), Node)?.Tooltip, "")
            If tip <> m_TipText Then
                m_TipText = tip
                If tip = "" Then m_Tip.Hide(Me) Else m_Tip.Show(tip, Me, e.X, e.Y + 20)
            End If
            If m_Pressed AndAlso m_Moving IsNot Nothing AndAlso e.Location <> m_Down Then
                Dim offset As New SizeF((e.X - m_Down.X) / m_Zoom.X, (e.Y - m_Down.Y) / m_Zoom.Y)
                If Grid.Snap Then
                    Dim p = m_DragStart + offset
                    offset = New SizeF(CSng(Math.Round(p.X / Grid.Size.Width) * Grid.Size.Width - m_DragStart.X), CSng(Math.Round(p.Y / Grid.Size.Height) * Grid.Size.Height - m_DragStart.Y))
                End If
                For Each t In m_Moving
                    t.Item1.Location = New PointF(t.Item2.X + If(t.Item3.XMoveable, offset.Width, 0), t.Item2.Y + If(t.Item3.YMoveable, offset.Height, 0))
                Next
                m_Moved = True
            ElseIf m_Pressed Then
                Invalidate()
            End If
            Dim before = m_Scroll
            MyBase.OnMouseMove(e)
            If m_Pressed AndAlso MouseAction = MouseAction.Pan AndAlso m_Scroll = before Then
                ScrollPosition = New Point(m_Scroll.X + m_Last.X - e.X, m_Scroll.Y + m_Last.Y - e.Y)
            End If
            m_Last = e.Location
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            m_TipText = ""
            m_Tip.Hide(Me)
            MyBase.OnMouseLeave(e)
        End Sub

        ''' <summary>
        ''' Ends a drag before MouseUp reaches the handlers: a zoom rectangle sets Zoom (at most 4,
        ''' the PFD's largest) and scrolls to it, a link drag raises BeforeAddLink and adds the link
        ''' unless cancelled, and a move raises AfterMove.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            If m_Pressed AndAlso e.Button = MouseButtons.Left Then
                m_Pressed = False
                If MouseAction = MouseAction.Zoom Then
                    Dim r = DragRectangle(e.Location)
                    If r.Width > 4 AndAlso r.Height > 4 Then
                        Dim corner = PointToAddFlow(r.Location)
                        Dim f = Math.Min(Math.Min(m_View.Width / r.Width, m_View.Height / r.Height), 4 / m_Zoom.X)
                        Zoom = New Zoom(m_Zoom.X * f, m_Zoom.Y * f)
                        ScrollPosition = New Point(CInt(corner.X * m_Zoom.X), CInt(corner.Y * m_Zoom.Y))
                    End If
                ElseIf m_LinkOrg IsNot Nothing Then
                    Dim dst = TryCast(HitTest(PointToAddFlow(e.Location), Function(i) TypeOf i Is Node AndAlso DirectCast(i, Node).InLinkable), Node)
                    If dst IsNot Nothing AndAlso dst IsNot m_LinkOrg Then
                        Dim args As New BeforeAddLinkEventArgs(m_LinkOrg, dst)
                        RaiseEvent BeforeAddLink(Me, args)
                        If Not args.Cancel.Cancel Then m_LinkOrg.Links.Add(dst)
                    End If
                ElseIf m_Moved Then
                    RaiseEvent AfterMove(Me, EventArgs.Empty)
                End If
                m_LinkOrg = Nothing
                m_Moving = Nothing
                Invalidate()
            End If
            MyBase.OnMouseUp(e)
        End Sub

        Private Function DragRectangle(p As Point) As Rectangle
            Return Rectangle.FromLTRB(Math.Min(m_Down.X, p.X), Math.Min(m_Down.Y, p.Y), Math.Max(m_Down.X, p.X), Math.Max(m_Down.Y, p.Y))
        End Function

        ''' <summary>
        ''' The wheel scrolls, unless Ctrl is held (the PFD zooms then).
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            If (ModifierKeys And Keys.Control) <> Keys.Control Then
                ScrollPosition = New Point(m_Scroll.X, m_Scroll.Y - e.Delta * 48 \ 120)
            End If
            MyBase.OnMouseWheel(e)
        End Sub

        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            Select Case keyData And Keys.KeyCode
                Case Keys.Left, Keys.Right, Keys.Up, Keys.Down
                    Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function
#End Region

#Region "Painting"
        Protected Overrides Sub OnResize(e As EventArgs)
            m_Dirty = True
            MyBase.OnResize(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Sync()
            If m_Lock > 0 Then Return
            Dim g = e.Graphics
            g.SetClip(New Rectangle(Point.Empty, m_View))
            g.SmoothingMode = SmoothingMode.AntiAlias
            Dim state = g.Save()
            g.TranslateTransform(-m_Scroll.X, -m_Scroll.Y)
            g.ScaleTransform(m_Zoom.X, m_Zoom.Y)
            If Grid.Draw AndAlso Grid.Style <> GridStyle.None Then DrawGrid(g)
            DrawItems(g, Items, True)
            If m_Pressed AndAlso m_LinkOrg IsNot Nothing Then
                Using p As New Pen(Color.Gray, 1 / m_Zoom.X) With {.DashStyle = DashStyle.Dash}
                    g.DrawLine(p, m_LinkOrg.Center, PointToAddFlow(m_Last))
                End Using
            End If
            g.Restore(state)
            If m_Pressed AndAlso MouseAction = MouseAction.Zoom Then
                Using p As New Pen(Color.Gray) With {.DashStyle = DashStyle.Dash}
                    g.DrawRectangle(p, DragRectangle(m_Last))
                End Using
            End If
            MyBase.OnPaint(e)
        End Sub

        ''' <summary>
        ''' One dot per grid point in view, left out while the points lie closer than 4 pixels.
        ''' </summary>
        Private Sub DrawGrid(g As Graphics)
            Dim stepX = Grid.Size.Width, stepY = Grid.Size.Height
            If stepX * m_Zoom.X < 4 OrElse stepY * m_Zoom.Y < 4 Then Return
            Dim dot = 1 / m_Zoom.X
            Dim x0 = Math.Floor(m_Scroll.X / m_Zoom.X / stepX) * stepX, y0 = Math.Floor(m_Scroll.Y / m_Zoom.Y / stepY) * stepY
            Dim x1 = (m_Scroll.X + m_View.Width) / m_Zoom.X, y1 = (m_Scroll.Y + m_View.Height) / m_Zoom.Y
            For x = x0 To x1 Step stepX
                For y = y0 To y1 Step stepY
                    g.FillRectangle(Brushes.Gray, CSng(x), CSng(y), dot, dot)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Links first, then the nodes in order: shape (unless Transparent), image, text; marks on
        ''' the selected items when asked.
        ''' </summary>
        Private Sub DrawItems(g As Graphics, items As IEnumerable(Of Item), marks As Boolean)
            Dim handle = 5 / m_Zoom.X
            For Each l In items.OfType(Of Link)()
                Dim route = l.Points.ToArray()
                Using p As New Pen(l.DrawColor, l.DrawWidth) With {.DashStyle = l.DashStyle}
                    g.DrawLines(p, route)
                End Using
                If marks AndAlso l.Selected Then
                    For Each pt In route
                        g.FillRectangle(SystemBrushes.Highlight, pt.X - handle / 2, pt.Y - handle / 2, handle, handle)
                    Next
                End If
            Next
            For Each n In items.OfType(Of Node)()
                Dim r = n.Bounds
                Dim ellipse = n.Shape.Style = ShapeStyle.Ellipse
                If Not n.Transparent Then
                    Using b As New SolidBrush(n.FillColor), p As New Pen(n.DrawColor, n.DrawWidth)
                        If ellipse Then g.FillEllipse(b, r) Else g.FillRectangle(b, r)
                        If ellipse Then g.DrawEllipse(p, r) Else g.DrawRectangle(p, r.X, r.Y, r.Width, r.Height)
                    End Using
                End If
                If n.ImageIndex >= 0 AndAlso n.ImageIndex < Images.Count Then g.DrawImage(Images(n.ImageIndex), r)
                If Not String.IsNullOrEmpty(n.Text) Then
                    Using b As New SolidBrush(n.TextColor), f = TextFormat(n.Alignment)
                        g.DrawString(n.Text, n.Font, b, r, f)
                    End Using
                End If
                If marks AndAlso n.Selected Then
                    Using p As New Pen(SystemColors.Highlight, 2 / m_Zoom.X)
                        g.DrawRectangle(p, r.X - handle / 2, r.Y - handle / 2, r.Width + handle, r.Height + handle)
                    End Using
                End If
            Next
        End Sub

        Private Shared Function TextFormat(a As Alignment) As StringFormat
            Dim name = a.ToString()
            Dim f As New StringFormat(StringFormatFlags.NoWrap Or StringFormatFlags.NoClip)
            f.Alignment = If(name.StartsWith("Left"), StringAlignment.Near, If(name.StartsWith("Right"), StringAlignment.Far, StringAlignment.Center))
            f.LineAlignment = If(name.EndsWith("TOP"), StringAlignment.Near, If(name.EndsWith("BOTTOM"), StringAlignment.Far, StringAlignment.Center))
            Return f
        End Function
#End Region

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then m_Tip.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
