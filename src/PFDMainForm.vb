' Hosts the process flow diagram canvas, the AddFlow control AddFlow1. It turns mouse, keyboard,
' drag-and-drop and context-menu input into changes to unit operations, annotations and their
' nodes, and hands drawing and node lookups to the PFDManager built around the same control in the
' constructor. Node positions, label positions and rotation live in each unit operation's
' ExtendedProperties, so handlers that move or rotate nodes write those keys back after changing
' the node. Interaction modes (pan, drag zoom, move versus connect) are held in form fields that
' the mouse and key handlers read, and the form reports changes through its public events.
' Printing is a two-step path: PrintPreview captures an image into m_ImageToPrint, then the print
' document's PrintPage handler either scales it onto one page or tiles it across pages using m_Row
' and m_Column.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports Lassalle.Flow
Imports FlarenetFramework
Imports System.Runtime.InteropServices
Imports Infragistics.Win.Printing
Imports System.Collections.ObjectModel
Imports FnetResources
Imports Microsoft.Practices.Composite.Events
Imports System.Windows.Forms.VisualStyles
Imports Infragistics.Documents.Reports.Report.Section

Partial Public Class PFDMainForm

    ''' <summary>
    ''' Used by CopyImage and PrintPreview with SM_CYHSCROLL and SM_CXVSCROLL to get the scroll bar
    ''' sizes, which are taken off the control's size before a screen capture.
    ''' </summary>
    Private Declare Function GetSystemMetrics Lib "user32.dll" (ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' Releases the icon handle behind a drag cursor that GiveFeedback has just replaced.
    ''' </summary>
    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' Raised by the click handler when zero or one item is selected; node is the clicked
    ''' annotation or Nothing, and isOnAnn tells which.
    ''' </summary>
    Public Event PFDSingleClick(node As Annotation, isOnAnn As Boolean)
    Public Event PFDDoubleClick(node As List(Of UnitOperationBase))
    Public Event PFDZoomFactorChanged(newZoomFactor As Double)
    ''' <summary>
    ''' A handler sets result to True to keep a unit dropped while EditOnAdd is on; if it stays
    ''' False, DragDrop removes the new unit again.
    ''' </summary>
    Public Event UnitOperationDraggedIn(nodes As List(Of UnitOperationBase), ByRef result As Boolean)
    Public Event DisplayLabelTypeChanged()

    ''' <summary>
    ''' Created in the constructor with AddFlow1; nearly every drawing, lookup and zoom call on this
    ''' form goes through it.
    ''' </summary>
    Public m_PFDManager As PFDManager = Nothing
    ''' <summary>
    ''' Flipped by RouteOrthogonal; starts True to match straight links.
    ''' </summary>
    Private m_IsStraightLine As Boolean = True
    ''' <summary>
    ''' Filled by PrintPreview and read by the PrintPage and DrawPage code, so PrintPreview must run
    ''' before the print document prints.
    ''' </summary>
    Private m_ImageToPrint As Image = Nothing

    ''' <summary>
    ''' System metric indexes passed to GetSystemMetrics for the horizontal scroll bar height and
    ''' the vertical scroll bar width.
    ''' </summary>
    Const SM_CYHSCROLL = 3
    Const SM_CXVSCROLL = 2


    ''' <summary>
    ''' Icon of the item being dragged, refreshed on each DragOver; GiveFeedback builds the drag
    ''' cursor from it.
    ''' </summary>
    Private m_DragIcon As Bitmap
    ''' <summary>
    ''' Drag cursor currently shown; its Tag holds the bitmap it was built from, so GiveFeedback can
    ''' tell when the icon has changed.
    ''' </summary>
    Private m_DragCursor As Cursor

    ''' <summary>
    ''' Set during DragDrop to the unit operation being added and its diagram position.
    ''' </summary>
    Private m_NewUnitOperation As UnitOperationBase
    Private m_NewUnitPosition As Point

    ''' <summary>
    ''' Held as Object so DragDrop can set AllowDrop on the WPF window by late binding; assigned
    ''' through ParentWindow.
    ''' </summary>
    Private m_ParentWindow As Object
    ''' <summary>
    ''' True while a held Ctrl key has switched between move and connect mode, so key repeats don't
    ''' switch again and KeyUp knows to switch back.
    ''' </summary>
    Private bCtrlPressed As Boolean = False

    ''' <summary>
    ''' Display variable name and unit passed to PrintPreview; DrawGridHeader prints them when the
    ''' case has no label of its own.
    ''' </summary>
    Private m_DisplayVariableName As String
    Private m_DisplayVariableUnit As String
    ''' <summary>
    ''' m_PrintAllTiled picks the tiled branch in PrintPage; m_Row is the 1-based tile row, and
    ''' m_Column is advanced just before each tile is drawn.
    ''' </summary>
    Private m_PrintAllTiled As Boolean
    Private m_Row, m_Column As Integer
    ''' <summary>
    ''' Page margin on each side in printer page units, used by the page layout and footer code.
    ''' </summary>
    Private m_Margin = 100

    ''' <summary>
    ''' Zoom limits used by the mouse-wheel range check; SaveImage exports at the maximum.
    ''' </summary>
    Private Const _zoomMaximum As Double = 4
    Private Const _zoomMinimum As Double = 0.01
    Public Shared ReadOnly Property ZoomMaximum()
        Get
            Return _zoomMaximum
        End Get
    End Property

    Public Shared ReadOnly Property ZoomMinimum()
        Get
            Return _zoomMinimum
        End Get
    End Property
    ''' <summary>
    ''' Top-left corner where the diagram image is drawn on a printed page. The header's last row
    ''' sits at 50 + 15 * 9.5 = 192.5, so Y = 210 leaves the image below it.
    ''' </summary>
    Private m_PfdStartPointX As Object = 100
    Private m_PfdStartPointY As Object = 210
    ''' <summary>
    ''' Height of the footer band taken off the printable height.
    ''' </summary>
    Private m_DefaultBottomHeight As Object = 25
    Private m_DefaultPrintingFont As Font = New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)
    Private m_DefaultForeBrush As SolidBrush = New SolidBrush(Color.Black)
    ''' <summary>
    ''' Taken off the drop point on both axes in DragDrop before dividing by zoom, so the new node's
    ''' corner lands 31 units up and left of the cursor.
    ''' </summary>
    Const blockHalfLength As Double = 31.0
    ''' <summary>
    ''' Vertical spacing between the header rows and the footer lines.
    ''' </summary>
    Private m_DefaultRowHeight As Single = 15.0F
    Private m_selectedAnnotation As Annotation = Nothing
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The manager must exist before Load runs; its ZoomFactor changes are relayed as
        ' PFDZoomFactorChanged.
        m_PFDManager = New PFDManager(AddFlow1)
        AddHandler m_PFDManager.PropertyChanged, AddressOf PFDManagerPropertyChanged

    End Sub

    Private Sub PFDMainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The control is customized before the diagram is drawn so new nodes pick up those
        ' settings.
        m_PFDManager.CustomizeAddFlow()

        m_PFDManager.DrawDiagram()
        LocalizeContextMenuItems()
        ' Raised after drawing so listeners can apply the current label type to the freshly drawn
        ' nodes.
        RaiseEvent DisplayLabelTypeChanged()
    End Sub

    ''' <summary>
    ''' These public members pass straight through to PFDManager, letting other parts of the program
    ''' change nodes without touching the control.
    ''' </summary>
    Public Sub UpdateNodeForUnitOperation(ByVal operation As UnitOperationBase, ByVal eventAggregator As IEventAggregator)
        m_PFDManager.UpdateNodeForUnitOperation(operation, eventAggregator)
    End Sub

    Public Sub DeleteNodeForUnitOperation(ByVal operation As UnitOperationBase)
        m_PFDManager.DeleteNodeForUnitOperation(operation)
    End Sub

    Public Function DrawUnitOperation(ByVal operation As UnitOperationBase, Optional ByVal isInitialize As Boolean = True) As Node
        Return m_PFDManager.DrawUnitOperation(operation, isInitialize)
    End Function

    Public Sub ResetValuesOnXYAxis()
        m_PFDManager.ResetValuesOnXYAxis()
    End Sub

    ''' <summary>
    ''' Pin node highlighted by MouseMove; at most one at a time, Nothing when the mouse is over no
    ''' pin.
    ''' </summary>
    Private m_MouseSelectedPin As Node


    ''' <summary>
    ''' Mouse position of the last pan step; each MouseMove scrolls by the difference and then
    ''' stores the new position.
    ''' </summary>
    Private m_PanStartPosition As Point
    Private Sub AddFlow1_MouseHover(sender As Object, e As EventArgs) Handles AddFlow1.MouseHover

    End Sub
    ''' <summary>
    ''' Set by MouseDown in pan mode and cleared by MouseUp, so panning happens only while the
    ''' button is held.
    ''' </summary>
    Private m_StartMove As Boolean = False
    Private Sub AddFlow1_MouseMove(sender As Object, e As MouseEventArgs) Handles AddFlow1.MouseMove
        Dim hitNode As Node = TryCast(AddFlow1.GetItemAt(AddFlow1.PointToAddFlow(e.Location)), Node)
        ' Panning needs empty space under the mouse, no highlighted pin, pan mode and a pressed
        ' button. Example: start (100,100), mouse now (90,120) gives scroll X +10 and Y -20, and
        ' (90,120) becomes the start for the next step.
        If hitNode Is Nothing And m_MouseSelectedPin Is Nothing And m_PanMode And m_StartMove Then
            AddFlow1.Cursor = Cursors.SizeAll
            AddFlow1.ScrollPosition = New Point(AddFlow1.ScrollPosition.X + (m_PanStartPosition.X - e.X), AddFlow1.ScrollPosition.Y + (m_PanStartPosition.Y - e.Y))
            m_PanStartPosition = New Point(e.X, e.Y)
            Return
        End If
        ' Pins are selectable only in connect mode (see ArrangeConnect), so in move mode no pin
        ' highlighting is done.
        If AddFlow1.CanMoveNode Then
            Return
        End If
        If (hitNode Is Nothing) Then
            If (m_MouseSelectedPin IsNot Nothing) Then
                m_MouseSelectedPin.Selected = False
                m_MouseSelectedPin = Nothing
            End If
            Return
        End If

        ' Only one pin is highlighted at a time. It is cleared when the mouse leaves it or moves
        ' onto another pin or a node that is not a pin.
        If (m_PFDManager.PinNodes.Contains(hitNode)) Then
            If (m_MouseSelectedPin IsNot Nothing) Then
                m_MouseSelectedPin.Selected = False
            End If
            m_MouseSelectedPin = hitNode
            m_MouseSelectedPin.Selected = True
            Return

        Else
            If (m_MouseSelectedPin IsNot Nothing) Then
                m_MouseSelectedPin.Selected = False
                m_MouseSelectedPin = Nothing
            End If

        End If
    End Sub


    ''' <summary>
    ''' Ignored while the solver runs. With several items selected, the event fires only if every
    ''' selected node is a unit operation, all of the same type, and none is a ControlValve or
    ''' ReliefValve.
    ''' </summary>
    Private Sub AddFlow1_DoubleClick(sender As Object, e As EventArgs) Handles AddFlow1.DoubleClick
        If (FlarenetApplication.Instance.CurrentCase.CurrentSolver.IsRunning) Then
            Return
        End If
        ' With several items selected, uoList collects the unit operations, and the first node
        ' that breaks the rule stops the loop. Two Pipe nodes raise the event with both; a Pipe
        ' with a Connector, or any non-unit node, raises nothing. If no node is selected (links
        ' only), uoList stays empty and no event is raised.
        If AddFlow1.SelectedItems.Count > 1 Then
            Dim canPop = True
            Dim uoList As List(Of UnitOperationBase) = New List(Of UnitOperationBase)
            For Each selectNode In AddFlow1.SelectedItems.OfType(Of Node)()
                If Not TypeOf selectNode.Tag Is UnitOperationBase OrElse selectNode.Tag.GetType().Equals(GetType(ControlValve)) OrElse selectNode.Tag.GetType().Equals(GetType(ReliefValve)) Then
                    canPop = False
                    Exit For
                End If
                For Each uo In uoList
                    If Not uo.GetType().Equals(selectNode.Tag.GetType()) Then
                        canPop = False
                    End If
                Next
                If Not canPop Then
                    Exit For
                End If
                uoList.Add(CType(selectNode.Tag, UnitOperationBase))
            Next
            If canPop AndAlso uoList.Count > 0 Then
                RaiseEvent PFDDoubleClick(uoList)
            End If
            Return
        End If

        ' A single unit node sends a list of one; an annotation opens its editor only if its Tag
        ' is one of the current case's annotations.
        Dim selectedObject As Node = TryCast(AddFlow1.SelectedItem, Node)
        If PFDManager.IsTopNode(selectedObject) Then
            Dim uoList As List(Of UnitOperationBase) = New List(Of UnitOperationBase)
            uoList.Add(CType(selectedObject.Tag, UnitOperationBase))
            RaiseEvent PFDDoubleClick(uoList)
        ElseIf PFDManager.IsAnnotation(selectedObject) Then
            For Each tmpAnn In FlarenetApplication.Instance.CurrentCase.AnnoManager.Annotations
                If selectedObject.Tag Is tmpAnn Then
                    ShowAnnotationForm(tmpAnn, False)
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Raises PFDSingleClick only when zero or one item is selected. For one node it also stores a
    ''' point 10 units below the node's bottom edge, e.g. a node at (40,60) with height 30 gives
    ''' (40,100); for a selected link or no selection the point is (0,0).
    ''' </summary>
    Private Sub AddFlow1_SingleClick(sender As Object, e As EventArgs) Handles AddFlow1.MouseClick
        Dim isOnAnn As Boolean = False
        ' Cleared on each click so an annotation clicked earlier is not reported again.
        SelectedAnnotation = Nothing
        If AddFlow1.SelectedItems.Count = 1 Then
            Dim selectNode As Node = TryCast(AddFlow1.SelectedItems(0), Node)
            If selectNode IsNot Nothing Then
                FlarenetFramework.Common.CurrentNodeLocation = New PointF(selectNode.Location.X, selectNode.Location.Y + selectNode.Size.Height + 10)
            Else
                FlarenetFramework.Common.CurrentNodeLocation = New PointF(0, 0)
            End If
            If PFDManager.IsAnnotation(selectNode) Then
                For Each tmpAnn In FlarenetApplication.Instance.CurrentCase.AnnoManager.Annotations
                    If selectNode.Tag Is tmpAnn Then
                        SelectedAnnotation = CType(selectNode.Tag, Annotation)
                        isOnAnn = True
                        Exit For
                    End If
                Next
            End If
            RaiseEvent PFDSingleClick(SelectedAnnotation, isOnAnn)
        ElseIf AddFlow1.SelectedItems.Count = 0 Then
            FlarenetFramework.Common.CurrentNodeLocation = New PointF(0, 0)
            RaiseEvent PFDSingleClick(SelectedAnnotation, False)
        End If
    End Sub


    ''' <summary>
    ''' Writes moved locations back to the model. A unit node stores both its own position and its
    ''' label's, because the label moves with it; a label stores its parent unit's LabelPosition; an
    ''' annotation updates its Location. Pins are not stored.
    ''' </summary>
    Private Sub AddFlow1_AfterMove(sender As Object, e As EventArgs) Handles AddFlow1.AfterMove
        For Each selectItem As Item In AddFlow1.SelectedItems
            If TypeOf selectItem Is Node Then
                Dim tempNode As Node = CType(selectItem, Node)
                If PFDManager.IsTopNode(tempNode) Then
                    CType(tempNode.Tag, UnitOperationBase).ExtendedProperties("Position") = tempNode.Location
                    CType(tempNode.Tag, UnitOperationBase).ExtendedProperties("LabelPosition") = m_PFDManager.FindLabel(tempNode).Location

                Else
                    If PFDManager.IsLabelNode(tempNode) Then
                        CType(tempNode.Parent.Tag, UnitOperationBase).ExtendedProperties("LabelPosition") = tempNode.Location
                    ElseIf PFDManager.IsAnnotation(tempNode) Then
                        CType(tempNode.Tag, Annotation).Location = tempNode.Location
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds connections itself and cancels the control's own link in every case. Already
    ''' connected units are refused. Pipe to Pipe gets a Connector placed midway, two non-pipes get
    ''' a Pipe placed midway, and a pipe with a non-pipe are joined pin to pin.
    ''' </summary>
    Private Sub AddFlow1_BeforeAddLink(sender As Object, e As BeforeAddLinkEventArgs) Handles AddFlow1.BeforeAddLink

        Dim orgNode As Node = PFDManager.GetTopNode(e.Org)
        Dim dstNode As Node = PFDManager.GetTopNode(e.Dst)
        Dim fromOp As UnitOperationBase = CType(orgNode.Tag, UnitOperationBase)
        Dim toOp As UnitOperationBase = CType(dstNode.Tag, UnitOperationBase)

        If fromOp.IsConnectedWith(toOp) Then
            e.Cancel.Cancel = True
            Return
        End If

        If fromOp.GetType().Equals(GetType(Pipe)) AndAlso toOp.GetType().Equals(GetType(Pipe)) Then
            ConnectTwoPipesOrNotPipes(e.Org, e.Dst, New DragItem(GetType(Connector), FnetResources.ResourcePFDImages.Connector0, 0))

        ElseIf Not fromOp.GetType().Equals(GetType(Pipe)) AndAlso Not toOp.GetType().Equals(GetType(Pipe)) Then
            ConnectTwoPipesOrNotPipes(e.Org, e.Dst, New DragItem(GetType(Pipe), FnetResources.ResourcePFDImages.Pipe0, 0))

        Else
            ' The source pin is searched near the centre of the origin node in screen coordinates,
            ' and the destination pin near the cursor.
            Dim newPoint As Point = PointToScreen(New Point(CInt(e.Org.Location.X + e.Org.Size.Width / 2), CInt(e.Org.Location.Y + e.Org.Size.Height / 2)))

            Dim srcNode As Node = m_PFDManager.FindNearestAvailablePinNode(e.Org, newPoint)
            Dim dstNode1 As Node = m_PFDManager.FindNearestAvailablePinNode(e.Dst, Cursor.Position)

            ' If either pin is missing, nothing is linked; otherwise the link, the model
            ' connection on fromOp and the change notice are made together.
            If srcNode IsNot Nothing AndAlso dstNode1 IsNot Nothing Then
                srcNode.Links.Add(dstNode1)
                fromOp.AddConnection(CType(srcNode.Tag, ConnectionPosition), New ConnectionInfo(CType(dstNode1.Tag, ConnectionPosition), toOp))

                FlarenetApplication.Instance.SubmitNodeChanges(Me, fromOp)
            End If
        End If
        e.Cancel.Cancel = True
    End Sub

    ''' <summary>
    ''' Creates a unit of the dragged type, copies its rotation into ExtendedProperties and draws it
    ''' at newPoint; the returned node's Tag is the new unit.
    ''' </summary>
    Private Function AddNewNodeBetweenTwoNodes(ByVal newItem As DragItem, ByVal newPoint As Point) As Node

        Dim op As UnitOperationBase = FlarenetApplication.Instance.CreateNewUnitOperationObject(Me, newItem.DragDataType, True, True)
        op.ExtendedProperties("RotationFlipType") = newItem.RotateFlipType
        Return m_PFDManager.DrawUnitOperation(op, newPoint)
    End Function

    ''' <summary>
    ''' Inserts a middle unit between two top nodes and connects both ends to it.
    ''' </summary>
    Private Sub ConnectTwoPipesOrNotPipes(ByVal originalNode As Node, ByVal destinationNode As Node, ByVal newItem As DragItem)
        Dim orgParentNode As Node = PFDManager.GetTopNode(originalNode)
        Dim dstParentNode As Node = PFDManager.GetTopNode(destinationNode)
        Dim fromOp As UnitOperationBase = CType(orgParentNode.Tag, UnitOperationBase)
        Dim toOp As UnitOperationBase = CType(dstParentNode.Tag, UnitOperationBase)

        ' Midpoint of the two top nodes, e.g. (100,50) and (300,150) give (200,100).
        Dim newPoint As Point = New Point(CInt(orgParentNode.Location.X + (dstParentNode.Location.X - orgParentNode.Location.X) / 2), CInt(orgParentNode.Location.Y + (dstParentNode.Location.Y - orgParentNode.Location.Y) / 2))
        Dim newNode As Node = AddNewNodeBetweenTwoNodes(newItem, newPoint)
        Dim newOp As UnitOperationBase = CType(newNode.Tag, UnitOperationBase)

        ' First connection: origin pin nearest its own centre to the new unit's pin nearest the
        ' midpoint, recorded on fromOp.
        Dim orgPinNodeLocation As Point = PointToScreen(New Point(CInt(originalNode.Location.X + originalNode.Size.Width / 2), CInt(originalNode.Location.Y + originalNode.Size.Height / 2)))
        Dim srcNode As Node = m_PFDManager.FindNearestAvailablePinNode(originalNode, orgPinNodeLocation)
        Dim dstNode1 As Node = m_PFDManager.FindNearestAvailablePinNode(newNode, newPoint)

        If srcNode IsNot Nothing AndAlso dstNode1 IsNot Nothing Then
            srcNode.Links.Add(dstNode1)
            fromOp.AddConnection(CType(srcNode.Tag, ConnectionPosition), New ConnectionInfo(CType(dstNode1.Tag, ConnectionPosition), newOp))
            FlarenetApplication.Instance.SubmitNodeChanges(Me, fromOp)
        End If
        ' Second connection runs from the destination's pin nearest the cursor to the new unit,
        ' recorded on toOp. The new unit's pin is looked up again after the first link has been
        ' made.
        dstNode1 = m_PFDManager.FindNearestAvailablePinNode(destinationNode, Cursor.Position)
        Dim srcNode1 As Node = m_PFDManager.FindNearestAvailablePinNode(newNode, newPoint)
        If dstNode1 IsNot Nothing AndAlso srcNode1 IsNot Nothing Then
            dstNode1.Links.Add(srcNode1)
            toOp.AddConnection(CType(dstNode1.Tag, ConnectionPosition), New ConnectionInfo(CType(srcNode1.Tag, ConnectionPosition), newOp))
            FlarenetApplication.Instance.SubmitNodeChanges(Me, toOp)
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+Add zooms in and Ctrl+Subtract zooms out. Ctrl+F switches mode, clears the held flag
    ''' and opens the locate dialog. Pressing Ctrl alone switches between move and connect mode
    ''' once, and KeyUp switches back, so the other mode lasts only while Ctrl is held.
    ''' </summary>
    Private Sub AddFlow1_KeyDown(sender As Object, e As KeyEventArgs) Handles AddFlow1.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.Add Then
            m_PFDManager.Zoom(False)
        ElseIf e.Control AndAlso e.KeyCode = Keys.Subtract Then
            m_PFDManager.Zoom(True)
        ElseIf e.Control AndAlso e.KeyCode = Keys.F Then
            bCtrlPressed = False
            ArrangeConnect()
            PopupLocateObjectDialog()
        ElseIf e.Control AndAlso Not bCtrlPressed Then
            bCtrlPressed = True
            ArrangeConnect()
        End If
    End Sub

    Private Sub AddFlow1_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles AddFlow1.PreviewKeyDown
        ' Arrow keys nudge the selection by one unit, only in move mode and with something
        ' selected.
        If AddFlow1.CanMoveNode AndAlso AddFlow1.SelectedItems.Count > 0 Then
            If e.KeyCode = Keys.Left Then
                MoveArrowKeys(-1, 0)
            ElseIf e.KeyCode = Keys.Right Then
                MoveArrowKeys(1, 0)
            ElseIf e.KeyCode = Keys.Up Then
                MoveArrowKeys(0, -1)
            ElseIf e.KeyCode = Keys.Down Then
                MoveArrowKeys(0, 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Two passes. The first checks that no selected unit node, its label, or a label selected
    ''' without its parent would go below zero; any one such item stops the whole move. The second
    ''' moves the items and stores the new positions. Example: a node at X = 0 with Left pressed
    ''' blocks every selected item.
    ''' </summary>
    Private Sub MoveArrowKeys(ByVal iX As Integer, iY As Integer)
        Dim bMove As Boolean = True

        For Each selectItem As Item In AddFlow1.SelectedItems
            ' Exact type match: only items whose type is Node itself are moved.
            If selectItem.GetType().Equals(GetType(Node)) Then
                Dim movedNode As Node = CType(selectItem, Node)
                If PFDManager.IsTopNode(movedNode) Then
                    Dim moveLabelNode As Node = m_PFDManager.FindLabel(movedNode)
                    If movedNode.Location.X + iX < 0 OrElse movedNode.Location.Y + iY < 0 OrElse moveLabelNode.Location.X + iX < 0 OrElse moveLabelNode.Location.Y + iY < 0 Then
                        bMove = False
                    End If

                End If
                If PFDManager.IsLabelNode(movedNode) AndAlso Not movedNode.Parent.Selected Then
                    If movedNode.Location.X + iX < 0 OrElse movedNode.Location.Y + iY < 0 Then
                        bMove = False
                    End If
                End If
            End If
        Next

        If bMove Then
            For Each selectItem As Item In AddFlow1.SelectedItems
                If selectItem.GetType().Equals(GetType(Node)) Then
                    Dim tempNode = CType(selectItem, Node)
                    If PFDManager.IsTopNode(tempNode) Then
                        Dim uo As UnitOperationBase = CType(tempNode.Tag, UnitOperationBase)
                        Dim labelNode As Node = m_PFDManager.FindLabel(tempNode)
                        tempNode.Location = New PointF(tempNode.Location.X + iX, tempNode.Location.Y + iY)
                        uo.ExtendedProperties("Position") = tempNode.Location
                        labelNode.Location = New PointF(labelNode.Location.X + iX, labelNode.Location.Y + iY)
                        uo.ExtendedProperties("LabelPosition") = labelNode.Location
                        Dim allConnectionPositions As List(Of ConnectionPosition) = uo.GetAllConnectionPositions()
                        For Each connectionPos In allConnectionPositions
                            ' Pins are moved by hand with their unit node so they stay on its
                            ' outline.
                            Dim pinNode As Node = m_PFDManager.FindPin(tempNode, connectionPos)
                            pinNode.Location = New PointF(pinNode.Location.X + iX, pinNode.Location.Y + iY)
                        Next
                    End If
                    ' A label whose parent is also selected was already moved with the parent, so
                    ' it is skipped here to avoid moving it twice.
                    If PFDManager.IsLabelNode(tempNode) AndAlso Not tempNode.Parent.Selected Then
                        Dim uo As UnitOperationBase = CType(tempNode.Parent.Tag, UnitOperationBase)
                        tempNode.Location = New PointF(tempNode.Location.X + iX, tempNode.Location.Y + iY)
                        uo.ExtendedProperties("LabelPosition") = tempNode.Location
                    End If
                End If
            Next
        End If

    End Sub


    Private Sub AddFlow1_KeyUp(sender As Object, e As KeyEventArgs) Handles AddFlow1.KeyUp
        ' Delete is refused in dynamic mode. If confirmation is on, a unit node is selected and
        ' the user answers No, the empty branch does nothing; otherwise the selection is deleted.
        If e.KeyCode = Keys.Delete Then
            If (FlarenetApplication.Instance.CurrentCase.IsDynamicMode()) Then
                MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic)
            ElseIf FlarenetApplication.Instance.GetPreferences().ConfirmDeleteUnitOperations AndAlso HasNodeSelected AndAlso Not ConfirmDeleteUnitObjects() Then
            Else
                DeleteObjects()
            End If
        ElseIf e.KeyCode = Keys.ControlKey AndAlso bCtrlPressed Then
            ' Releasing Ctrl after it switched the mode switches back.
            bCtrlPressed = False

            ArrangeConnect()
        End If
    End Sub

    Public Event PanModeChanged(panMode As Boolean)
    ''' <summary>
    ''' A mouse down with exactly one selected item leaves pan mode and tells listeners; otherwise,
    ''' in pan mode, it records the pan start and sets the move cursor.
    ''' </summary>
    Private Sub AddFlow1_MouseDown(sender As Object, e As MouseEventArgs) Handles AddFlow1.MouseDown
        If AddFlow1.SelectedItems.Count = 1 Then
            m_PanMode = False
            RaiseEvent PanModeChanged(False)

        Else
            If m_PanMode Then
                m_PanStartPosition = New Point(e.X, e.Y)
                AddFlow1.Cursor = Cursors.SizeAll
                m_StartMove = True
            End If
        End If
    End Sub

    Private Sub AddFlow1_MouseUp(sender As Object, e As MouseEventArgs) Handles AddFlow1.MouseUp
        ' A drag zoom finishes on mouse up: the control's zoom action is turned off and the new
        ' zoom factor is reported. The manager's scroll state is refreshed on every mouse up.
        If m_DragZoomMode Then
            AddFlow1.MouseAction = Lassalle.Flow.MouseAction.None
            RaiseEvent PFDZoomFactorChanged(m_PFDManager.ZoomFactor)
        ElseIf m_PanMode Then
            m_StartMove = False
        End If
        m_PFDManager.ScrollChanged()
    End Sub


    ''' <summary>
    ''' Ctrl+wheel zooms around the mouse. The step is Delta / 6000, so a 120 notch gives 0.02 and
    ''' Zoom receives 1.02. The scroll position is first set back to the manager's stored Scroll_X
    ''' and Scroll_Y.
    ''' </summary>
    Private Sub AddFlow1_MouseWheel(sender As Object, e As MouseEventArgs) Handles AddFlow1.MouseWheel
        If My.Computer.Keyboard.CtrlKeyDown Then
            AddFlow1.ScrollPosition = New Point(m_PFDManager.Scroll_X, m_PFDManager.Scroll_Y)
            m_PFDManager.ScrollChanged()
            Dim ZoomFactor As Double = e.Delta / 6000
            ' Zooming in is allowed only if current + step stays at or below 4, and zooming out
            ' only if it stays at or above 0.01; a zero delta does nothing.
            If (ZoomFactor > 0 AndAlso ZoomFactor + AddFlow1.Zoom.X <= ZoomMaximum) OrElse (ZoomFactor < 0 AndAlso AddFlow1.Zoom.X + ZoomFactor >= ZoomMinimum) Then
                Dim mousePt As Point = AddFlow1.PointToClient(MousePosition)
                ' How far the point under the mouse moves when scaled, e.g. mouse (500,300) with
                ' step 0.02 gives (10,6).
                Dim Adjust As Point = New Point(CInt(mousePt.X * (ZoomFactor + 1)), CInt(mousePt.Y * (ZoomFactor + 1))) - mousePt
                m_PFDManager.Zoom(ZoomFactor + 1)
                Dim nDiagramSize As SizeF = AddFlow1.GetDiagramSize
                ' The shift is scaled by the larger diagram side per 1000 times the new zoom. A
                ' 2000 by 1000 diagram at zoom 1.02 gives 2.04, so (10,6) scrolls by about
                ' (20,12).
                Dim nFactor As Double = Math.Max(nDiagramSize.Width / 1000, nDiagramSize.Height / 1000)
                nFactor = m_PFDManager.ZoomFactor * nFactor
                Dim y As Integer = CInt(AddFlow1.ScrollPosition.Y + Adjust.Y * nFactor)
                Dim x As Integer = CInt(AddFlow1.ScrollPosition.X + Adjust.X * nFactor)
                AddFlow1.ScrollPosition = New Point(x, y)
                m_PFDManager.ScrollChanged()
            End If
        End If
    End Sub

    Private Sub PFDManagerPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only zoom changes are relayed; the manager's other property changes are ignored here.
        If (e.PropertyName = "ZoomFactor") Then
            RaiseEvent PFDZoomFactorChanged(m_PFDManager.ZoomFactor)
        End If
    End Sub

    Private Sub AddFlow1_DragEnter(sender As Object, e As DragEventArgs) Handles AddFlow1.DragEnter
        ' Only DragItem payloads are accepted, and only as a move.
        If e.Data.GetDataPresent(GetType(DragItem)) Then
            e.Effect = DragDropEffects.Move
        End If
    End Sub


    ''' <summary>
    ''' Adds the dropped unit at the cursor. It creates the object, then either draws it at once or,
    ''' with EditOnAdd, draws it and keeps it only if a listener agrees.
    ''' </summary>
    Private Sub AddFlow1_DragDrop(sender As Object, e As DragEventArgs) Handles AddFlow1.DragDrop
        ' only add unit operation object if the case is NOT in dynamic mode
        If (FlarenetApplication.Instance.CurrentCase.IsDynamicMode()) Then
            MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic)
        Else
            Dim dropItem As DragItem = CType(e.Data.GetData(GetType(DragItem)), DragItem)

            m_NewUnitOperation = FlarenetApplication.Instance.CreateNewUnitOperationObject(Me, dropItem.DragDataType, False, False)
            ' Exact type match on SourceBase: a new source is marked ignored in every scenario
            ' except the current one.
            If m_NewUnitOperation.GetType().Equals(GetType(SourceBase)) Then
                For Each tmpScenario As Scenario In FlarenetApplication.Instance.GetScenarios()
                    If tmpScenario.UID <> FlarenetApplication.Instance.GetCurrentScenario().UID Then
                        tmpScenario.GetSourceData(m_NewUnitOperation.UID).Ignored = True
                    End If
                Next
            End If
            m_NewUnitOperation.ExtendedProperties("RotationFlipType") = dropItem.RotateFlipType
            Dim cursorLocation As Point = PointToClient(Cursor.Position)
            ' AutoScrollPosition is zero or negative, so subtracting it adds the scroll offset.
            ' Example: cursor (231,131), no scroll, zoom 2 gives (200,100) after the offset and
            ' (100,50) after dividing; negative results are clamped to 0.
            m_NewUnitPosition = New Point(cursorLocation.X - AddFlow1.AutoScrollPosition.X, cursorLocation.Y - AddFlow1.AutoScrollPosition.Y)
            m_NewUnitPosition.X = CInt(m_NewUnitPosition.X - blockHalfLength)
            m_NewUnitPosition.Y = CInt(m_NewUnitPosition.Y - blockHalfLength)
            m_NewUnitPosition.X = CInt(m_NewUnitPosition.X / m_PFDManager.ZoomFactor)
            m_NewUnitPosition.Y = CInt(m_NewUnitPosition.Y / m_PFDManager.ZoomFactor)
            If m_NewUnitPosition.X < 0 Then
                m_NewUnitPosition.X = 0
            End If
            If m_NewUnitPosition.Y < 0 Then
                m_NewUnitPosition.Y = 0
            End If
            ' EditOnAdd off: draw, mark the case dirty and announce the new node.
            If Not FlarenetApplication.Instance.GetPreferences().EditOnAdd Then
                m_PFDManager.DrawUnitOperation(m_NewUnitOperation, m_NewUnitPosition)
                FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
                FlarenetApplication.Instance.RaiseNodeAddedEvent(Me, m_NewUnitOperation)
            Else
                Dim newUnitOPList As List(Of UnitOperationBase) = New List(Of UnitOperationBase)
                newUnitOPList.Add(m_NewUnitOperation)
                Dim result As Boolean = False
                m_PFDManager.DrawUnitOperation(m_NewUnitOperation, m_NewUnitPosition)
                FlarenetApplication.Instance.RaiseNodeAddedEvent(Me, m_NewUnitOperation)
                ' result stays False unless a handler sets it, so with no handler the new unit is
                ' removed again and its node deleted.
                RaiseEvent UnitOperationDraggedIn(newUnitOPList, result)
                If (result) Then
                    FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
                Else
                    FlarenetApplication.Instance.RemoveUnitOperationObject(Me, m_NewUnitOperation, True, False)
                    DeleteNodeForUnitOperation(m_NewUnitOperation)
                End If
            End If
        End If
        ' Runs after every drop, including one refused in dynamic mode: re-enables drops on the
        ' hosting WPF window, late-bound and only when one is set.
        If m_ParentWindow IsNot Nothing Then m_ParentWindow.AllowDrop = True

    End Sub

    ''' <summary>
    ''' Adds a named unit with the given rotation through the DrawUnitOperation overload that takes
    ''' isInitialize, passed as False.
    ''' </summary>
    Public Sub AddSourceFromImportSource(ByVal valveName As String, ByVal item As DragItem)
        Dim newuo As UnitOperationBase = FlarenetApplication.Instance.CreateNewUnitOperationObject(Me, item.DragDataType, False, False)
        newuo.Name = valveName
        newuo.ExtendedProperties("RotationFlipType") = CType(item.RotateFlipType, Integer)
        m_PFDManager.DrawUnitOperation(newuo, False)
    End Sub

    ''' <summary>
    ''' The node is removed before the unit leaves the unit operation manager.
    ''' </summary>
    Public Sub DeleteSourceFromImportSource(ByVal uo As UnitOperationBase)
        DeleteNodeForUnitOperation(uo)
        FlarenetApplication.Instance.CurrentCase.UnitOpManager.RemoveUnitOperationObject(uo)
    End Sub

    ''' <summary>
    ''' Uses the icon captured in DragOver as the cursor. A blank 1 by 1 bitmap stands in until the
    ''' first DragOver. The cursor is made once for each icon, and the one it replaces is released
    ''' (its icon handle only on Windows, where user32 lives).
    ''' </summary>
    Private Sub AddFlow1_GiveFeedback(sender As Object, e As GiveFeedbackEventArgs) Handles AddFlow1.GiveFeedback
        e.UseDefaultCursors = False
        If ((e.Effect And DragDropEffects.Move) = DragDropEffects.Move) Then
            If (m_DragIcon Is Nothing) Then
                m_DragIcon = New Bitmap(1, 1)
            End If
            Dim oldCursor As Cursor = m_DragCursor
            If (oldCursor Is Nothing OrElse oldCursor.Tag IsNot m_DragIcon) Then
                m_DragCursor = New Cursor(m_DragIcon.GetHicon()) With {.Tag = m_DragIcon}
            End If
            Cursor.Current = m_DragCursor
            ' The new cursor is made current before the old one is released, so the cursor on
            ' screen is never a disposed one.
            If (oldCursor IsNot Nothing AndAlso oldCursor IsNot m_DragCursor) Then
                If (Environment.OSVersion.Platform = PlatformID.Win32NT) Then DestroyIcon(oldCursor.Handle)
                oldCursor.Dispose()
            End If
        Else
            Cursor.Current = Cursors.No
        End If
    End Sub

    Private Sub AddFlow1_DragOver(sender As Object, e As DragEventArgs) Handles AddFlow1.DragOver
        ' Stores the payload's icon for GiveFeedback; any other data gets effect None, so
        ' GiveFeedback shows the No cursor.
        If e.Data.GetDataPresent(GetType(DragItem)) Then
            Dim info = CType(e.Data.GetData(GetType(DragItem)), DragItem)
            m_DragIcon = info.DragDataIcon
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Switches all links between straight and orthogonal routing and returns True when orthogonal
    ''' routing is now active.
    ''' </summary>
    Public Function RouteOrthogonal() As Boolean
        m_IsStraightLine = Not m_IsStraightLine
        Dim bReturnValue As Boolean

        If m_IsStraightLine Then
            m_PFDManager.ChangeLinkStyles(LineStyle.Straight)
            bReturnValue = False
        Else
            m_PFDManager.ChangeLinkStyles(LineStyle.OrthogonalEx)
            bReturnValue = True
        End If

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Pass a Boolean to set move mode, or nothing to switch it. In move mode, pipes, unit nodes,
    ''' labels and annotations are selectable and pins are not, with small pins; in connect mode
    ''' this is reversed and big pins are shown. Returns True when connect mode is now active.
    ''' </summary>
    Public Function ArrangeConnect(Optional ByVal canMoveNode As Object = Nothing) As Boolean
        If canMoveNode IsNot Nothing Then
            AddFlow1.CanMoveNode = canMoveNode
        Else
            AddFlow1.CanMoveNode = Not AddFlow1.CanMoveNode
        End If
        For Each linkNode As Node In m_PFDManager.PipeNodes
            linkNode.Selectable = AddFlow1.CanMoveNode
        Next
        For Each linkNode As Node In m_PFDManager.UnitOperationNodes
            linkNode.Selectable = AddFlow1.CanMoveNode
        Next
        For Each linkNode As Node In m_PFDManager.LabelNodes()
            linkNode.Selectable = AddFlow1.CanMoveNode
        Next
        For Each linkNode As Node In m_PFDManager.AnnotationNodes()
            linkNode.Selectable = AddFlow1.CanMoveNode
        Next
        For Each linkNode As Node In m_PFDManager.PinNodes
            linkNode.Selectable = Not AddFlow1.CanMoveNode
        Next

        m_PFDManager.ShowBigPins = Not AddFlow1.CanMoveNode
        If AddFlow1.CanMoveNode Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads the stored rotation, RotateNoneFlipNone when the key was never set.
    ''' </summary>
    Friend Shared Function GetRotationFlipType(ByVal operation As UnitOperationBase) As System.Drawing.RotateFlipType
        Dim value As Object = operation.ExtendedProperties("RotationFlipType")
        Dim rft As RotateFlipType = RotateFlipType.RotateNoneFlipNone
        If (value IsNot Nothing) Then rft = CType(value, RotateFlipType)
        Return rft
    End Function

    ''' <summary>
    ''' Rotates each selected unit node a quarter turn clockwise in the model and redraws its shape;
    ''' labels, pins and annotations are filtered out.
    ''' </summary>
    Public Sub RotateClockwise()
        Dim selectedNodes As IEnumerable(Of Node) = AddFlow1.SelectedItems.OfType(Of Node)().Where(Function(n) PFDManager.IsTopNode(n))
        For i = 0 To selectedNodes.Count - 1
            Dim selectedNode As Node = selectedNodes.ElementAtOrDefault(i)
            Dim srcOp As UnitOperationBase = CType(selectedNode.Tag, UnitOperationBase)
            srcOp.ExtendedProperties("RotationFlipType") = RotateFlipTypeExtension.RotateClockwise(PFDMainForm.GetRotationFlipType(srcOp))
            m_PFDManager.UpdateNodeShape(selectedNode)
        Next
    End Sub

    ''' <summary>
    ''' Same pattern as RotateClockwise with a horizontal flip applied to the stored rotation.
    ''' </summary>
    Public Sub FlipHorizontal()
        Dim selectedNodes As IEnumerable(Of Node) = AddFlow1.SelectedItems.OfType(Of Node)().Where(Function(n) PFDManager.IsTopNode(n))
        For i = 0 To selectedNodes.Count - 1
            Dim selectedNode As Node = selectedNodes.ElementAtOrDefault(i)
            Dim srcOp As UnitOperationBase = CType(selectedNode.Tag, UnitOperationBase)
            srcOp.ExtendedProperties("RotationFlipType") = RotateFlipTypeExtension.FlipHorizontal(PFDMainForm.GetRotationFlipType(srcOp))
            m_PFDManager.UpdateNodeShape(selectedNode)
        Next

    End Sub

    ''' <summary>
    ''' Same pattern with a vertical flip.
    ''' </summary>
    Public Sub FlipVertical()
        Dim selectedNodes As IEnumerable(Of Node) = AddFlow1.SelectedItems.OfType(Of Node)().Where(Function(n) PFDManager.IsTopNode(n))
        For i = 0 To selectedNodes.Count - 1
            Dim selectedNode As Node = selectedNodes.ElementAtOrDefault(i)
            Dim srcOp As UnitOperationBase = CType(selectedNode.Tag, UnitOperationBase)
            srcOp.ExtendedProperties("RotationFlipType") = RotateFlipTypeExtension.FlipVertical(PFDMainForm.GetRotationFlipType(srcOp))
            m_PFDManager.UpdateNodeShape(selectedNode)
        Next

    End Sub

    ''' <summary>
    ''' Opens the annotation editor as a modal dialog owned by the parent window and centred on it.
    ''' </summary>
    Public Sub ShowAnnotationForm(ByVal annotation As Annotation, ByVal isNew As Boolean)
        Dim editor As AnnotationEditor = New AnnotationEditor(m_PFDManager, annotation, isNew)
        editor.ShowInTaskbar = False
        editor.Owner = ParentWindow
        editor.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        editor.ShowDialog()
    End Sub

    ''' <summary>
    ''' Exports the diagram as EMF (filter index 1) or as a PDF page. Zoom is raised to the maximum
    ''' for the export and set back afterwards. In the PDF, the image sits on a landscape page, 780
    ''' wide with a top margin of 25.
    ''' </summary>
    Public Sub SaveImage()
        Dim dialog As SaveFileDialog = New SaveFileDialog()
        dialog.Title = FnetResources.Resources.SavePFDtoFile
        dialog.InitialDirectory = AppDomain.CurrentDomain.BaseDirectory
        dialog.Filter = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}(*.emf)|*.emf|{1}(*.pdf)|*.pdf", "Enhanced MetaFile", "PDF")
        dialog.RestoreDirectory = True
        If (dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            Dim oldZoomFactor As Double = m_PFDManager.ZoomFactor
            m_PFDManager.ZoomFactor = PFDMainForm.ZoomMaximum
            Dim exportImage As Imaging.Metafile = AddFlow1.ExportMetafile(False, True, False, True)
            If dialog.FilterIndex = 1 Then
                exportImage.Save(dialog.FileName, System.Drawing.Imaging.ImageFormat.Emf)
            Else
                Dim pdfReport As Infragistics.Documents.Reports.Report.Report = New Infragistics.Documents.Reports.Report.Report()
                Dim section As Infragistics.Documents.Reports.Report.Section.ISection = pdfReport.AddSection()
                Dim rimage = New Infragistics.Documents.Reports.Graphics.Image(exportImage)
                section.PageOrientation = Infragistics.Documents.Reports.Report.PageOrientation.Landscape
                Dim pImage As Infragistics.Documents.Reports.Report.IImage = section.AddImage(rimage)
                pImage.Width = New Infragistics.Documents.Reports.Report.FixedWidth(780)
                pImage.Margins.Top = 25
                pdfReport.Publish(dialog.FileName, Infragistics.Documents.Reports.Report.FileFormat.PDF)
            End If
            m_PFDManager.ZoomFactor = oldZoomFactor
        End If

    End Sub

    ''' <summary>
    ''' 0 copies the whole diagram as a metafile, 1 copies only the selection and warns when nothing
    ''' is selected, 2 copies a screen capture of the visible area minus visible scroll bars, and 3
    ''' copies a metafile exported with the same flags as the tiled print.
    ''' </summary>
    Public Sub CopyImage(ByVal selectedIndex As Integer)
        Select Case selectedIndex
            Case 0
                Dim exportImage As Imaging.Metafile = AddFlow1.ExportMetafile(False, True, False, True)
                ClipboardMetafileHelper.PutEnhMetafileOnClipboard(Me.Handle, exportImage)
            Case 1
                If AddFlow1.SelectedItem Is Nothing Then
                    MessageBox.Show(FnetResources.ResourcesMessage.Message_NoSelection, FnetResources.Resources.Wizard_BravilioFlareSystemAnalyzer, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Dim exportImage As Imaging.Metafile = AddFlow1.ExportMetafile(True, True, False, True)
                ClipboardMetafileHelper.PutEnhMetafileOnClipboard(Me.Handle, exportImage)

            Case 2
                Dim hScrollHeight As Integer = 0
                Dim vScrollWidth As Integer = 0
                If AddFlow1.HorizontalScroll.Visible Then
                    hScrollHeight = GetSystemMetrics(SM_CYHSCROLL)
                End If
                If AddFlow1.VerticalScroll.Visible Then
                    vScrollWidth = GetSystemMetrics(SM_CXVSCROLL)
                End If
                Dim capturedImage As Image = ScreenCapturer.Capture(AddFlow1.Handle, AddFlow1.Width - vScrollWidth, AddFlow1.Height - hScrollHeight)
                Clipboard.SetImage(capturedImage)
            Case 3
                Dim exportImage As Imaging.Metafile = AddFlow1.ExportMetafile(False, False, True, True)
                ClipboardMetafileHelper.PutEnhMetafileOnClipboard(Me.Handle, exportImage)

        End Select
    End Sub


    ''' <summary>
    ''' Each grid method forces the dot style first. Returns True when the grid is now hidden.
    ''' </summary>
    Public Function ToggleGridDisplay() As Boolean
        AddFlow1.Grid.Style = GridStyle.Dots
        AddFlow1.Grid.Draw = Not AddFlow1.Grid.Draw
        AddFlow1.Refresh()
        Dim bRes As Boolean
        If AddFlow1.Grid.Draw = False Then
            bRes = True
        Else
            bRes = False
        End If
        Return bRes
    End Function

    ''' <summary>
    ''' Doubles the grid spacing and returns False once the width reaches 64, e.g. 32 becomes 64 and
    ''' returns False, so the caller can disable the action.
    ''' </summary>
    Public Function Coarser() As Boolean
        AddFlow1.Grid.Style = GridStyle.Dots
        AddFlow1.Grid.Size = New Size(AddFlow1.Grid.Size.Width * 2, AddFlow1.Grid.Size.Height * 2)
        AddFlow1.Refresh()

        If AddFlow1.Grid.Size.Width >= 64 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Halves the grid spacing and returns False once the width is 4 or less, e.g. 8 becomes 4 and
    ''' returns False.
    ''' </summary>
    Public Function Finer() As Boolean
        AddFlow1.Grid.Style = GridStyle.Dots
        AddFlow1.Grid.Size = New Size(CInt(AddFlow1.Grid.Size.Width / 2), CInt(AddFlow1.Grid.Size.Height / 2))
        AddFlow1.Refresh()
        If AddFlow1.Grid.Size.Width <= 4 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True when snapping is now off.
    ''' </summary>
    Public Function Snap() As Boolean
        AddFlow1.Grid.Style = GridStyle.Dots
        AddFlow1.Grid.Snap = Not AddFlow1.Grid.Snap
        AddFlow1.Refresh()
        If AddFlow1.Grid.Snap = False Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Captures what to print, then shows the preview in landscape. The index cases match
    ''' CopyImage, except that case 0 zooms to fit first, case 1 scrolls to the selection for the
    ''' export and then scrolls back, and case 3 exports from the origin for tiled printing.
    ''' </summary>
    Public Sub PrintPreview(ByVal selectedIndex As Integer, ByVal disVarName As String, ByVal disVarUnit As String)
        m_DisplayVariableName = disVarName
        m_DisplayVariableUnit = disVarUnit
        m_PrintAllTiled = False
        Dim exportImage As Imaging.Metafile
        Select Case selectedIndex
            Case 0
                m_PFDManager.ZoomAll()
                exportImage = AddFlow1.ExportMetafile(False, True, False, True)
                m_ImageToPrint = exportImage
            Case 1
                If AddFlow1.SelectedItem Is Nothing Then
                    MessageBox.Show(FnetResources.ResourcesMessage.Message_NoSelection, FnetResources.Resources.Wizard_BravilioFlareSystemAnalyzer, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Dim scrollPos As Point = AddFlow1.ScrollPosition
                ScrollToSelectedItems()
                exportImage = AddFlow1.ExportMetafile(True, True, False, True)
                AddFlow1.ScrollPosition = scrollPos
                m_ImageToPrint = exportImage
            Case 2
                Dim hScrollHeight As Integer = 0
                Dim vScrollWidth As Integer = 0
                If AddFlow1.HorizontalScroll.Visible Then
                    hScrollHeight = GetSystemMetrics(SM_CYHSCROLL)
                End If
                If AddFlow1.VerticalScroll.Visible Then
                    vScrollWidth = GetSystemMetrics(SM_CXVSCROLL)
                End If
                m_ImageToPrint = ScreenCapturer.Capture(AddFlow1.Handle, AddFlow1.Width - vScrollWidth, AddFlow1.Height - hScrollHeight)
            Case 3
                m_PrintAllTiled = True
                Dim scrollPos As Point = AddFlow1.ScrollPosition
                AddFlow1.ScrollPosition = New Point(0, 0)
                exportImage = AddFlow1.ExportMetafile(False, False, True, True)
                AddFlow1.ScrollPosition = scrollPos
                m_ImageToPrint = exportImage
                ' Tiling starts at row 1, column 0, because PrintPage adds one to the column
                ' before drawing the first tile.
                m_Row = 1
                m_Column = 0
        End Select
        UltraPrintPreviewDialog1.Document = UltraPrintDocument1
        UltraPrintDocument1.DefaultPageSettings.Landscape = True
        UltraPrintPreviewDialog1.PrintDialogButtonVisible = True
        UltraPrintPreviewDialog1.ShowDialog()
    End Sub

    Public Sub Zooming(ByVal bZoomOut As Boolean)
        m_PFDManager.Zoom(bZoomOut)
    End Sub

    Public Sub ZoomTo(ByVal factor As Double)
        m_PFDManager.ZoomTo(factor)
    End Sub

    ''' <summary>
    ''' True while drag zoom is active; MouseUp reads it to end the zoom drag.
    ''' </summary>
    Private m_DragZoomMode As Boolean = False


    ''' <summary>
    ''' Turns drag zoom on or off; turning it on also ends pan mode and tells listeners, because the
    ''' two modes share the control's MouseAction.
    ''' </summary>
    Public Sub DragZoomClick()
        If AddFlow1.MouseAction = Lassalle.Flow.MouseAction.Zoom Then
            AddFlow1.MouseAction = Lassalle.Flow.MouseAction.None
            m_DragZoomMode = False
        Else
            AddFlow1.MouseAction = Lassalle.Flow.MouseAction.Zoom
            m_DragZoomMode = True
            m_PanMode = False
            RaiseEvent PanModeChanged(False)
        End If

    End Sub

    Private m_PanMode As Boolean = False

    ''' <summary>
    ''' Sets pan mode from the caller; turning it on clears drag zoom and sets the control to pan,
    ''' turning it off sets no mouse action.
    ''' </summary>
    Public Sub PanModeClick(panMode As Boolean)
        m_PanMode = panMode
        If (m_PanMode And m_DragZoomMode) Then
            m_DragZoomMode = False
        End If
        If panMode = True Then
            AddFlow1.MouseAction = Lassalle.Flow.MouseAction.Pan
        Else
            AddFlow1.MouseAction = Lassalle.Flow.MouseAction.None
        End If
    End Sub


    Public Sub ZoomAllClick()
        m_PFDManager.ZoomAll()

    End Sub

#Region "Print"
    ''' <summary>
    ''' Draws the header in rows spaced m_DefaultRowHeight below a top margin of 50. The version is
    ''' on row 2 (y 80); user, job, project, description, scenario and label are on rows 3 to 8 (y
    ''' 95 to 170), with their values 100 units right of the captions. The diagram title is on row
    ''' 9.5 (y 192.5).
    ''' </summary>
    Private Sub DrawGridHeader(ByVal pageContentWidth As Integer, ByVal availableheight As Integer, ByVal g As Graphics)
        Dim leftMargin As Integer = 100
        Dim topMargin As Integer = 50
        Dim titleFont As Font = New Font(m_DefaultPrintingFont.FontFamily, m_DefaultPrintingFont.Size + 4, FontStyle.Bold, m_DefaultPrintingFont.Unit)
        Dim keyFont As Font = New Font(m_DefaultPrintingFont.FontFamily, m_DefaultPrintingFont.Size + 2, FontStyle.Bold, m_DefaultPrintingFont.Unit)
        g.DrawString("Bravilio Flare System Analyzer", titleFont, m_DefaultForeBrush, CSng(leftMargin + pageContentWidth / 3), CSng(topMargin))
        Dim bravilioImage As Bitmap = New Bitmap(FnetResources.Resources.aspenone_white)
        g.DrawImage(bravilioImage, leftMargin + pageContentWidth - bravilioImage.Width, topMargin)

        g.DrawString(FnetResources.Resources.Print_Version & "38.0.0.380", m_DefaultPrintingFont, m_DefaultForeBrush, CSng(leftMargin + pageContentWidth / 2.2), CSng(topMargin + m_DefaultRowHeight * 2))


        g.DrawString(FnetResources.Resources.Print_UserName, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin, CSng(topMargin + m_DefaultRowHeight * 3))
        g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.UserName, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin + 100, CSng(topMargin + m_DefaultRowHeight * 3))

        g.DrawString(FnetResources.Resources.Print_JobCode, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin, CSng(topMargin + m_DefaultRowHeight * 4))
        g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.JobCode, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin + 100, CSng(topMargin + m_DefaultRowHeight * 4))

        g.DrawString(FnetResources.Resources.Print_Project, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin, CSng(topMargin + m_DefaultRowHeight * 5))
        g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.Project, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin + 100, CSng(topMargin + m_DefaultRowHeight * 5))

        g.DrawString(FnetResources.Resources.Print_Description, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin, CSng(topMargin + m_DefaultRowHeight * 6))
        ' Line breaks are replaced by spaces so the description stays on its single row.
        g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.Description.Replace(vbNewLine, " "), m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin + 100, CSng(topMargin + m_DefaultRowHeight * 6))

        g.DrawString(FnetResources.Resources.Print_Scenario, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin, CSng(topMargin + m_DefaultRowHeight * 7))
        g.DrawString(FlarenetApplication.Instance.CurrentCase.CurrentScenario.Name, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin + 100, CSng(topMargin + m_DefaultRowHeight * 7))

        Dim labelValue As String

        ' The case's own label wins; otherwise the display variable is printed, as "name /(unit )"
        ' when a unit is set.
        If (String.IsNullOrEmpty(FlarenetApplication.Instance.DocumentationDescriptions.Label)) Then
            If (Not String.IsNullOrEmpty(m_DisplayVariableUnit)) Then
                labelValue = m_DisplayVariableName & " /(" & m_DisplayVariableUnit & " )"
            Else
                labelValue = m_DisplayVariableName
            End If
        Else
            labelValue = FlarenetApplication.Instance.DocumentationDescriptions.Label
        End If
        g.DrawString(FnetResources.Resources.Print_Label, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin, CSng(topMargin + m_DefaultRowHeight * 8))
        g.DrawString(labelValue, m_DefaultPrintingFont, m_DefaultForeBrush, leftMargin + 100, CSng(topMargin + m_DefaultRowHeight * 8))

        g.DrawString(FnetResources.Resources.Print_PFD, keyFont, m_DefaultForeBrush, CSng(leftMargin + pageContentWidth / 2), CSng(topMargin + m_DefaultRowHeight * 9.5))
        titleFont.Dispose()
        keyFont.Dispose()
        bravilioImage.Dispose()

    End Sub

    ''' <summary>
    ''' Draws a rule and two text lines in the footer band. On an 850-high page, the rule is at 850
    ''' - 25 - 100 + 5 = 730, the file name with "Page n of m" after a tab is at 740, and the print
    ''' time is at 755.
    ''' </summary>
    Private Sub AddPageBottomInfo(ByVal g As Graphics, ByVal TotalPageHeight As Integer, ByVal PageContentWidth As Integer, ByVal pageNum As Integer, ByVal pageCount As Integer)

        Dim myPen As Pen = New Pen(Color.Black, 1)
        g.DrawLine(myPen, m_Margin, TotalPageHeight - m_DefaultBottomHeight - m_Margin + 5, m_Margin + PageContentWidth, TotalPageHeight - m_DefaultBottomHeight - m_Margin + 5)
        Dim fileName As String = FlarenetApplication.Instance.CurrentCase.CaseFileName
        fileName = fileName & vbTab & String.Format(System.Globalization.CultureInfo.CurrentCulture, "Page {0} of {1}", pageNum, pageCount)

        g.DrawString(fileName, m_DefaultPrintingFont, m_DefaultForeBrush, New RectangleF(m_Margin, TotalPageHeight - m_DefaultBottomHeight - m_Margin + m_DefaultRowHeight, PageContentWidth, m_DefaultRowHeight))
        g.DrawString("Printed At " + DateTime.Now.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat), m_DefaultPrintingFont, m_DefaultForeBrush, New RectangleF(m_Margin, CSng(TotalPageHeight - m_DefaultBottomHeight - m_Margin + m_DefaultRowHeight * 2), CSng(PageContentWidth), CSng(m_DefaultRowHeight)))
        myPen.Dispose()
    End Sub

    Private Sub UltraPrintDocument1_PrintPage(sender As Object, e As PrintPageEventArgs) Handles UltraPrintDocument1.PrintPage
        ' Example for a 1100 by 850 landscape page: content width 900 and available height 850 -
        ' 25 - 200 = 625.
        Dim pageContentWidth = e.PageBounds.Width - 2 * m_Margin
        Dim availableheight = e.PageBounds.Height - m_DefaultBottomHeight - 2 * m_Margin

        Dim printScale As Single = 1.0F
        If (m_PrintAllTiled = False) Then
            If FlarenetApplication.Instance.GetPreferences().PrintHeader Then
                DrawGridHeader(pageContentWidth, availableheight, e.Graphics)
            End If

            ' The single-page scale fits both sides. For a 1800 by 400 image, min(900/1800, (625 -
            ' 100 - 25)/400) = min(0.5, 1.25) = 0.5, so it is drawn 900 by 200 at (100,210).
            printScale = pageContentWidth / m_ImageToPrint.Width
            Dim hScale = (availableheight - m_Margin - 25) / m_ImageToPrint.Height
            printScale = Math.Min(printScale, hScale)
            e.Graphics.DrawImage(m_ImageToPrint, m_PfdStartPointX, m_PfdStartPointY, m_ImageToPrint.Width * printScale, m_ImageToPrint.Height * printScale)
            ' draw line to separate content and bottom info
            If FlarenetApplication.Instance.GetPreferences().PrintFooter Then
                AddPageBottomInfo(e.Graphics, e.PageBounds.Height, pageContentWidth, 1, 1)
            End If
        Else
            If FlarenetApplication.Instance.GetPreferences().PrintHeader Then
                DrawGridHeader(pageContentWidth, availableheight, e.Graphics)
            End If
            ' Tiled path: the column is advanced before drawing, and headHeight = 210 - 100 = 110
            ' is taken off each slice's height.
            m_Column = m_Column + 1
            DrawPage(pageContentWidth, availableheight, m_PfdStartPointX, m_PfdStartPointY, m_PfdStartPointY - 100, e)

        End If

    End Sub

    ''' <summary>
    ''' Ceiling division for positive values: 1800/900 gives 2, 1850/900 gives 3 because of the
    ''' remainder, and 0 gives 0.
    ''' </summary>
    Private Function GetIntDividedNum(ByVal dividend As Double, ByVal divisor As Double) As Integer
        Dim remainder As Double = dividend Mod divisor    ' Compute integer remainder.
        Dim quotient As Double = (dividend - remainder) / divisor  ' Compute integer quotient.
        Dim result As Integer = 0
        If quotient > 0 Then
            result = CInt(quotient)
        End If
        If remainder > Double.Epsilon Then
            result = result + 1
        End If
        Return result
    End Function

    ''' <summary>
    ''' Cuts the exported image into page-sized slices and draws the slice for m_Row and m_Column.
    ''' Each call prints one page and sets HasMorePages. Each slice is cut, and the pages counted,
    ''' at the page's content width and at availableheight minus headHeight.
    ''' </summary>
    Private Sub DrawPage(ByVal pageContentWidth As Integer, ByVal availableheight As Integer, ByVal pfdStartPointX As Integer, ByVal pfdStartPointY As Integer, ByVal headHeight As Integer, ByVal e As PrintPageEventArgs)

        ' Example: a 1850 by 1000 image, width 900, available height 625 and headHeight 110 give
        ' 515-high slices, so 2 rows and 3 columns. The last row is 1000 - 515 = 485 high and the
        ' last column is 1850 - 1800 = 50 wide.
        Dim totalRowNum As Integer = GetIntDividedNum(m_ImageToPrint.Height, availableheight - headHeight)
        Dim totalColumnNum As Integer = GetIntDividedNum(m_ImageToPrint.Width, pageContentWidth)
        Dim rectHeight As Integer
        If (m_Row = totalRowNum) Then
            rectHeight = m_ImageToPrint.Height - (totalRowNum - 1) * (availableheight - headHeight)
        Else
            rectHeight = (availableheight - headHeight)
        End If

        Dim rectWidth As Integer
        If (m_Column = totalColumnNum) Then
            rectWidth = m_ImageToPrint.Width - (totalColumnNum - 1) * pageContentWidth
        Else
            rectWidth = pageContentWidth
        End If

        ' Source origin of the slice, e.g. column 2 of row 1 starts at (900,0).
        Dim srcx As Integer = pageContentWidth * (m_Column - 1)
        Dim srcy As Integer = (availableheight - headHeight) * (m_Row - 1)
        e.Graphics.DrawImage(m_ImageToPrint, New Rectangle(pfdStartPointX, pfdStartPointY, rectWidth, rectHeight), srcx, srcy, rectWidth, rectHeight, GraphicsUnit.Pixel)

        If (FlarenetApplication.Instance.GetPreferences().PrintFooter) Then
            ' Pages are numbered row by row: row 2, column 1 of a 3-column layout is page 4 of 6.
            AddPageBottomInfo(e.Graphics, e.PageBounds.Height, pageContentWidth, m_Column + totalColumnNum * (m_Row - 1), totalRowNum * totalColumnNum)
        End If
        ' After the last tile, the counters return to row 1, column 0 so the next print or preview
        ' starts over.
        If (m_Column >= totalColumnNum And m_Row >= totalRowNum) Then
            e.HasMorePages = False
            m_Column = 0
            m_Row = 1
        Else
            e.HasMorePages = True
        End If
        ' At the end of a row, the next call begins the following row, with column 0 because
        ' PrintPage adds one before drawing.
        If (m_Column = totalColumnNum) Then
            If (m_Row < totalRowNum) Then
                m_Row = m_Row + 1
            End If
            m_Column = 0
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Scrolls so the top-left of the selected nodes and link points is at the view origin.
    ''' PrintPreview calls it only after checking that something is selected.
    ''' </summary>
    Private Sub ScrollToSelectedItems()
        Dim minX As Single = Single.MaxValue
        Dim minY As Single = Single.MaxValue

        For Each selectNode As Node In AddFlow1.SelectedItems.OfType(Of Node)()
            If selectNode.Location.X < minX Then
                minX = selectNode.Location.X
            End If
            If selectNode.Location.Y < minY Then
                minY = selectNode.Location.Y
            End If
        Next
        For Each selectedLink As Link In AddFlow1.SelectedItems.OfType(Of Link)()
            For Each unknownPointF As Object In selectedLink.Points
                Dim pt As PointF = If(unknownPointF, New PointF())
                If pt.X < minX Then
                    minX = pt.X
                End If
                If pt.Y < minY Then
                    minY = pt.Y
                End If
            Next
        Next
        AddFlow1.ScrollPosition = New Point(CInt(minX), CInt(minY))
    End Sub

    ''' <summary>
    ''' Context menu captions come from the resource strings so they follow the UI language.
    ''' </summary>
    Private Sub LocalizeContextMenuItems()
        Me.CutToolStripMenuItem.Text = FnetResources.Resources.Context_Cut
        Me.CopyToolStripMenuItem.Text = FnetResources.Resources.Context_Copy
        Me.PasteToolStripMenuItem.Text = FnetResources.Resources.Context_Paste
        Me.DeleteToolStripMenuItem.Text = FnetResources.Resources.Context_Delete
        Me.SelectAllToolStripMenuItem.Text = FnetResources.Resources.Context_Select
        Me.LocateObjectMenuItem.Text = FnetResources.Resources.Context_LoacteObject
        Me.RotateToolStripMenuItem.Text = FnetResources.Resources.Context_Rotate
        Me.Rotate90ToolStripMenuItem.Text = FnetResources.Resources.Context_Rotate90
        Me.Rotate180ToolStripMenuItem.Text = FnetResources.Resources.Context_Rotate180
        Me.Rotate270ToolStripMenuItem.Text = FnetResources.Resources.Context_Rotate270
        Me.FlipXToolStripMenuItem.Text = FnetResources.Resources.Context_HFlip
        Me.FlipYToolStripMenuItem.Text = FnetResources.Resources.Context_VFilp

    End Sub

    ''' <summary>
    ''' Selects every node; links keep their current selection state.
    ''' </summary>
    Private Sub SelectAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelectAllToolStripMenuItem.Click
        For Each flowNode As Node In AddFlow1.Nodes
            flowNode.Selected = True
        Next
    End Sub

    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click
        CopyObjects()
    End Sub

    Private Sub CutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CutToolStripMenuItem.Click
        ' Cut deletes only when the copy succeeded, so in dynamic mode nothing is removed.
        If CopyObjects() Then
            DeleteObjects()
        End If
    End Sub

    Private Sub PasteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PasteToolStripMenuItem.Click
        ' Pastes at the context menu's top-left corner, converted to this form's client
        ' coordinates.
        Dim currentPoint As Point = PointToClient(New Point(ContextMenuStrip1.Left, ContextMenuStrip1.Top))
        PasteObjects(currentPoint)
    End Sub

    Private Sub DeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteToolStripMenuItem.Click
        If (FlarenetApplication.Instance.CurrentCase.IsDynamicMode()) Then
            MsgBox(ResourcesMessage.Message_Flowsheet_Dynamic)
        ElseIf Not FlarenetApplication.Instance.GetPreferences().ConfirmDeleteUnitOperations OrElse Not HasNodeSelected OrElse ConfirmDeleteUnitObjects() Then
            DeleteObjects()
        End If
    End Sub

    Private Sub Rotate90ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Rotate90ToolStripMenuItem.Click
        RotateClockwise()
    End Sub

    Private Sub Rotate180ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Rotate180ToolStripMenuItem.Click
        ' Half and three-quarter turns are repeated quarter turns, each redrawing the shapes.
        RotateClockwise()
        RotateClockwise()
    End Sub

    Private Sub Rotate270ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Rotate270ToolStripMenuItem.Click
        RotateClockwise()
        RotateClockwise()
        RotateClockwise()
    End Sub

    Private Sub FlipXToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FlipXToolStripMenuItem.Click
        FlipHorizontal()
    End Sub

    Private Sub FlipYToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FlipYToolStripMenuItem.Click
        FlipVertical()
    End Sub


    Private Sub LocateObjectMenuItem_Click(sender As Object, e As EventArgs) Handles LocateObjectMenuItem.Click
        PopupLocateObjectDialog()
    End Sub


    Private Function ConfirmDeleteUnitObjects() As Boolean
        ' No is the default button, so pressing Enter keeps the objects.
        If MessageBox.Show(FnetResources.ResourcesMessage.Message_ConfirmDeleteUnitOperations, "Bravilio Flare System Analyzer", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Starts a toolbox drag from the canvas only while the left button is down; the drop is
    ''' handled by AddFlow1_DragDrop. A disposed or missing control is skipped.
    ''' </summary>
    Public Sub OnButtonToolboxMouseDown(ByVal tag As DragItem)
        If AddFlow1 Is Nothing OrElse AddFlow1.IsDisposed Then Return
        If Control.MouseButtons = Windows.Forms.MouseButtons.Left Then
            AddFlow1.DoDragDrop(tag, DragDropEffects.Move)
        End If
    End Sub

    Public Function CopyObjects() As Boolean
        ' Copying is refused with a message in dynamic mode.
        If (FlarenetApplication.Instance.CurrentCase.IsDynamicMode()) Then
            MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic)
            Return False
        End If
        Return m_PFDManager.CopyObjects()
    End Function

    Public ReadOnly Property CanPasteObjects As Boolean
        Get
            Return m_PFDManager.CanPasteObjects
        End Get
    End Property

    Public Function PasteObjects(ByVal location As Point) As Boolean
        ' Returns False without touching the diagram when the manager has nothing to paste.
        If Not CanPasteObjects Then
            Return False
        End If
        m_PFDManager.PasteObjects(location)
        Return True
    End Function

    Public Function PasteObjects() As Boolean
        ' Pastes at the diagram origin.
        Return PasteObjects(New Point(0, 0))
    End Function

    Public ReadOnly Property HasNodeSelected As Boolean
        Get
            ' Counts only unit nodes; selected labels, pins and annotations don't make this True.
            Return (AddFlow1.SelectedItems.OfType(Of Node)().Where(Function(n) PFDManager.IsTopNode(n)).Count() > 0)
        End Get
    End Property

    ''' <summary>
    ''' True when at least one link is selected.
    ''' </summary>
    Public ReadOnly Property HasLinkSelected As Boolean
        Get
            Return (AddFlow1.SelectedItems.OfType(Of Link)().Count() > 0)
        End Get
    End Property

    Public Property ParentWindow As System.Windows.Window
        Get
            Return m_ParentWindow
        End Get
        Set(value As System.Windows.Window)
            m_ParentWindow = value
        End Set
    End Property

    Public Property SelectedAnnotation As Annotation
        Get
            Return m_selectedAnnotation
        End Get
        Set(value As Annotation)
            m_selectedAnnotation = value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing while the solver runs. Links and nodes are gathered into lists before anything
    ''' is deleted, and a warning is shown when neither is selected.
    ''' </summary>
    Public Sub DeleteObjects()
        If (FlarenetApplication.Instance.CurrentCase.CurrentSolver.IsRunning) Then
            Return
        End If
        Dim LinksToDelete As New List(Of Link)
        Dim NodesToDelete As New List(Of Node)
        For Each oItem As Item In AddFlow1.SelectedItems
            If TypeOf oItem Is Link Then
                LinksToDelete.Add(CType(oItem, Link))
            ElseIf TypeOf oItem Is Node Then
                NodesToDelete.Add(CType(oItem, Node))
            End If
        Next
        If LinksToDelete.Count = 0 AndAlso NodesToDelete.Count = 0 Then
            MessageBox.Show(FnetResources.ResourcesMessage.Message_NoObjectSelected, FnetResources.Resources.Wizard_BravilioFlareSystemAnalyzer, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Links go first, each followed by a change notice for the unit owning the origin pin;
        ' then unit nodes and annotations are deleted, and selected labels and pins are left
        ' alone.
        For Each l As Link In LinksToDelete
            m_PFDManager.DeleteLink(l)
            FlarenetApplication.Instance.SubmitNodeChanges(Me, CType(l.Org.Parent.Tag, UnitOperationBase))
        Next
        For Each deleteNode As Node In NodesToDelete
            If (PFDManager.IsTopNode(deleteNode)) Then
                m_PFDManager.DeleteNode(deleteNode)
            ElseIf (PFDManager.IsAnnotation(deleteNode)) Then
                m_PFDManager.DeleteAnnotation(deleteNode)
            End If

        Next
    End Sub

    Public Function GetTextLabelWithUnit(text As String) As String
        Return m_PFDManager.GetTextLabelWithUnit(text)
    End Function

    Public Function GetUnitStringByLabelName(ByVal text As String) As String
        Return m_PFDManager.GetUnitStringByLabelName(text)
    End Function

    Public Sub RefreshTextForUnitOperationByLabel(ByVal unitList As ObservableCollection(Of String))
        m_PFDManager.RefreshTextForUnitOperationByLabel(unitList)
    End Sub

    Public Sub RefreshTextForUnitOperationWithoutLabel()
        m_PFDManager.RefreshTextForUnitOperationWithoutLabel()
    End Sub

    Public Sub RefreshPFDFromPreferences(ByVal prefer As Preference)
        m_PFDManager.RefreshPFDFromPreferences(prefer)
    End Sub

    ''' <summary>
    ''' Opens the locate dialog over the case's unit operations; on OK, the node whose Tag is the
    ''' chosen unit is scrolled into view and selected. SingleOrDefault expects at most one node
    ''' with that Tag.
    ''' </summary>
    Public Sub PopupLocateObjectDialog()
        Dim dialog = New LocateObjectDialog(FlarenetApplication.Instance.CurrentCase.GetUnitOps())
        dialog.ShowInTaskbar = False
        dialog.Owner = ParentWindow
        dialog.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner

        If dialog.ShowDialog() Then
            If dialog.SelectedItem IsNot Nothing Then
                Dim locatedNode = AddFlow1.Items.OfType(Of Node).SingleOrDefault(Function(n) n.Tag Is dialog.SelectedItem)
                If locatedNode IsNot Nothing Then
                    locatedNode.BringIntoView()
                    AddFlow1.SelectedItem = locatedNode
                End If
            End If
        End If
    End Sub

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As CancelEventArgs) Handles ContextMenuStrip1.Opening
        ' Every editing item is disabled while the solver runs. Delete also works with links
        ' alone, and Paste depends on the manager having something to paste.
        CutToolStripMenuItem.Enabled = HasNodeSelected AndAlso Not FlarenetApplication.Instance.CurrentCase.CurrentSolver.IsRunning
        CopyToolStripMenuItem.Enabled = HasNodeSelected AndAlso Not FlarenetApplication.Instance.CurrentCase.CurrentSolver.IsRunning
        PasteToolStripMenuItem.Enabled = CanPasteObjects AndAlso Not FlarenetApplication.Instance.CurrentCase.CurrentSolver.IsRunning
        DeleteToolStripMenuItem.Enabled = (HasNodeSelected OrElse HasLinkSelected) AndAlso Not FlarenetApplication.Instance.CurrentCase.CurrentSolver.IsRunning
        RotateToolStripMenuItem.Enabled = HasNodeSelected AndAlso Not FlarenetApplication.Instance.CurrentCase.CurrentSolver.IsRunning
    End Sub


End Class
